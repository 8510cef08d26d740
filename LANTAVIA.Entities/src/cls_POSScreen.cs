/*
 * Holds a synced POS screen definition, mapped to the POSScreen table, and also serves as a set of
 * shared, process-wide working objects for the till. The instance members are the screen's own
 * data: description, active flag, barcode and name. The static members hold the current debtor,
 * employee, sales order and line, product, loyalty customer, till state, payout, activity log,
 * return order, stocktake, gift card and purchase order. Because the working objects are static,
 * every screen instance sees the same ones. Assigning a new object replaces it for all readers,
 * while code holding the previous instance keeps that one.
 */
using LANTAVIA.Enums;
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    [Table("POSScreen", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSScreen")]
    public class cls_POSScreen : cls_POSAttributeBase, INotifyPropertyChanged
    {
        /// <summary>
        /// These two carry no Field attribute.
        /// </summary>
        public bool AdditionalLogging { get; set; }
        public decimal LaybyWithheldPercentage { get; set; }

        [Field(Sync = true)]
        public string Description { get; set; } = "";

        [Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;

        [Field(Sync = false)]
        public String Barcode { get; set; }

        [Field(Sync = true, DBFieldName = "Name")]
        public String ScreenName { get; set; }

        public cls_POSScreen()
        {
        }

        public event PropertyChangedEventHandler PropertyChanged;


        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSDebtor Debtor { get; set; } = new cls_POSDebtor();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSEmployee Employee { get; set; } = new cls_POSEmployee() { Name = "" };

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSSalesOrder SalesOrder { get; set; } = new cls_POSSalesOrder();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSSalesOrderLine SalesOrderLine { get; set; } = new cls_POSSalesOrderLine();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSOrderProduct Product { get; set; } = new cls_POSOrderProduct();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSLoyaltyCustomer LoyaltyCustomer { get; set; } = new cls_POSLoyaltyCustomer();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSTill Till { get; set; } = new cls_POSTill();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSTillTransaction TillTransaction { get; set; } = new cls_POSTillTransaction();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSPayout Payout { get; set; } = new cls_POSPayout();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSActivityLog Activity { get; set; } = new cls_POSActivityLog();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSSalesOrder SalesOrderForReturn { get; set; } = new cls_POSSalesOrder();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSStocktake StockTake { get; set; } = new cls_POSStocktake();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POSGiftCard GiftCard { get; set; } = new cls_POSGiftCard();

        [Bindable(true)]
        [Field(Sync = false)]
        public static cls_POS_PurchaseOrder PurchaseOrder { get; set; } = new cls_POS_PurchaseOrder();
    }
}
