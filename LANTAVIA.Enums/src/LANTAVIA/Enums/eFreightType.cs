namespace LANTAVIA.Enums
{
    /// <summary>
    /// The kind a FREIGHT_TYPE entry stands for (its NumField1).
    /// </summary>
    public enum eFreightType
    {
        Dangerous_Goods = 1
    }
}
