/*
 * Import option enumerations; every member is numbered from 1, so a zero default matches no
 * member.
 */
namespace LANTAVIA.Entities;

public enum ImportFileStructure
{
    Flat = 1,
    HeaderLines = 2
}

public enum ImportFileType
{
    CSV = 1
}

public enum ImportType
{
    Consignment = 1,
    CustomerOrder = 2
}

public enum ImportFileLineType
{
    Header = 1,
    Line = 2
}
