namespace LANTAVIA.Enums
{
    /// <summary>
    /// Which flag field of a FREIGHT_TYPE entry holds a setting (cls_Param.GetFlagField's number).
    /// FlagField1, 4 and 5 are read by name elsewhere (valid type, dangerous goods, controlled
    /// goods); this number is this file's own choice among the free ones.
    /// </summary>
    public enum FreightTypeFlagIndex
    {
        dlvByPalletsWrappedinPlastic = 2
    }
}
