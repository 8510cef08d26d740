/*
 * Bindable wrapper around a cls_PurchaseOrder. ID, TotalCartons and StatusID pass straight through
 * to PurchaseOrderClass, while the status code and description live in a separate cls_Param. Only
 * TotalCartons, StatusCode and StatusDesc raise PropertyChanged.
 */
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    public class cls_POS_PurchaseOrder: INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        [Bindable(true)]
        public long ID
        {
            get
            {
                return PurchaseOrderClass.ID;
            }
            set 
            { 
                PurchaseOrderClass.ID = value;
            }
        }

        [Bindable(true)]
        public string OrderNumber
        {
            get 
            {
                // An order with ID 0 shows no number. Otherwise the order number and back-order
                // number are joined by a hyphen, so 1042 and 1 give "1042-1".
                if (PurchaseOrderClass.ID==0) {  return ""; };
                return $"{PurchaseOrderClass.OrderNo}-{PurchaseOrderClass.BackOrderNo}"; 
            }
        }

        [Bindable(true)]
        public int TotalCartons
        {
            get { return PurchaseOrderClass.TotalCartons; }
            set 
            { 
                PurchaseOrderClass.TotalCartons = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TotalCartons"));
            }
        }

        [Bindable(true)]
        public long StatusID
        {
            get { return PurchaseOrderClass.StatusID; }
            set { PurchaseOrderClass.StatusID = value; }
        }

        /// <summary>
        /// Not linked to StatusID: setting one leaves the other unchanged.
        /// </summary>
        private cls_Param _typStatus = new();
        [Bindable(true)]
        public string StatusCode
        {
            get { return _typStatus.Code; }
            set 
            { 
                _typStatus.Code = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("StatusCode"));
            }
        }

        [Bindable(true)]
        public string StatusDesc
        {
            get { return _typStatus.Description; }
            set 
            { 
                _typStatus.Description = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("StatusDesc"));
            }
        }

        /// <summary>
        /// Replacing the wrapped order raises no notification, even though ID, OrderNumber,
        /// TotalCartons and StatusID all read from it.
        /// </summary>
        [Bindable(false)]
        public cls_PurchaseOrder PurchaseOrderClass { get; set; } = new();
    }
}
