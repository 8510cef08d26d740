/// <summary>
/// Four invoice line document kinds numbered 1–4; 0 matches no kind.
/// </summary>
public enum EnumTMSConsignInvLineDocumentType
{
    DocType_Consignment = 1,
    DocType_CNCredit = 2,
    DocType_InvMinimumCharge = 3,
    DocType_InvExtraAdminFee = 4,
}
