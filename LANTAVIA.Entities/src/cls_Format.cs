/*
 * Declares an empty class with no members.
 */
namespace LANTAVIA.Entities;

public class cls_Format
{
}
