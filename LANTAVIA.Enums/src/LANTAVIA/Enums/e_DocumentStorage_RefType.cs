/*
 * Names the kind of record that a stored document is attached to.
 */
namespace LANTAVIA.Enums
{
    public enum e_DocumentStorage_RefType
    {
        Product = 1,
        SupplierProduct = 2,
        Formula = 3,
        MFG_BOM = 4,
        MFG_JOB = 5,
        MFG_Routing = 6,
        QA_Scale = 7,
        CRM_Notes = 8,
        EQUIP = 9,
        Debtor = 10,
        Creditor = 11,
        CreditorInvoice = 12,
        ServiceJob = 13,
        RMS_Record = 14,
        Sales_Order = 15,
        Debtor_Invoice = 16,
        Issues = 17,
        // WMS
        Customer_Order = 18,
        /// <summary>
        /// The values run from 1 to 21 with no gaps, so a new kind would take 22.
        /// </summary>
        Assets = 19,
        Purchase_Order = 20,
        Consignment = 21
    }
}
