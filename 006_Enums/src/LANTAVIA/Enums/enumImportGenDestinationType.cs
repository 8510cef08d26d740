namespace LANTAVIA.Enums
{
    /// <summary>
    /// Values are spread out by destination. GenericNonSpecific (9999) is used when no other
    /// destination fits.
    /// </summary>
    public enum enumImportGenDestinationType
    {
        Unknown = 0,
        Pricing = 1,
        Debtor = 20,
        Creditor = 30,
        IMS_Product = 40,
        WMS_Product = 50,
        TMS_FuelTransactions = 100,
        CreditorInvoice = 200,
        GLBudget = 1000,
        GLRevisedBudget = 1001,     // Requires a special flag. Will import with the GL_Year from MRTABLES
        GenericNonSpecific = 9999,      // to be used when none of the above applies - this is used to cut down Create files off being too big
    }
}
