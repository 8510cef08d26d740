/*
 * Four position choices; CurrentLocation is zero and so is the default value.
 */
namespace LANTAVIA.Enums;

public enum enumPositionType
{
    CurrentLocation = 0,
    SelectConsignment = 1,
    SelectDepot = 2,
    SelectAddress = 3
}
