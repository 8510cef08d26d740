namespace LANTAVIA.Enums
{
    /// <summary>
    /// Sections of a pricing code grid (clsNewPricingCodeVariables.GetGridColumnInfo). They are
    /// OR-ed into the same eGridContents value, so they take bits that eGridContents leaves free.
    /// </summary>
    [System.Flags]
    public enum eGridObjectType : long
    {
        VariableElement = 0x0000000400000000,
        MinMaxValue = 0x0000000800000000,
        IncludeQtyFrom = 0x0000001000000000,
        WrapQtyBreak = 0x0000002000000000,
        IncludeQtyTo = 0x0000004000000000,
        DateColumns = 0x0000008000000000
    }
}
