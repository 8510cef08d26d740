/*
 * Product line on a POS order for data binding; most setters raise PropertyChanged with the
 * property name. ProductImage never returns null and falls back to a blank bitmap. AccessoryKit is
 * a bool view of IsAccessoryKit: its getter derives from the enum, and its setter only raises the
 * notification. Because IsAccessoryKit calls that setter, changing the enum refreshes bindings on
 * the bool. Kit products and search results start as empty lists.
 */
using System.ComponentModel;
using System.Drawing;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_POSOrderProduct : INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler? PropertyChanged;

		private long _lID;
		private string _sCode = "";
		private string _sShortDescription = "";
		private string _sLongDescription = "";
		private Image? _imgProductImage;
		private YesNoType _ynIsAccessoryKit;
		private string _sProductSearchString = "";
		/// <summary>
		/// Defaults to true unless a caller turns it off.
		/// </summary>
		public bool AutoAddProduct { get; set; } = true;

		[Bindable(true)]
		public long ID
		{
			get { return _lID; }
			set 
			{
				_lID = value;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ID"));
			}
		}

		[Bindable(true)]
		public string Code
		{
			get { return _sCode; }
			set 
			{
				_sCode = value;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Code"));
			}
		}

		[Bindable(true)]
		public string ShortDescription
		{
			get { return _sShortDescription; }
			set 
			{
				_sShortDescription = value;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ShortDescription"));
			}
		}

		[Bindable(true)]
		public string LongDescription
		{
			get { return _sLongDescription; }
			set 
			{
				_sLongDescription = value;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LongDescription"));
			}
		}

		[Bindable(true)]
		public Image ProductImage
		{
			get 
			{
				if (_imgProductImage == null)
				{
					// A new 100×100 blank bitmap is created on every read while no image is set,
					// so repeated reads return different objects.
					return new Bitmap(100, 100);
				}
				return _imgProductImage; 
			}
			set 
			{
				_imgProductImage = value;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ProductImage"));
			}
		}

		[Bindable(true)]
		public bool AccessoryKit
		{
			get { return IsAccessoryKit == YesNoType.Yes; }
			set
			{
                // The assigned value is discarded; the bool always comes from IsAccessoryKit, and
                // this setter only tells bindings to re-read it.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("AccessoryKit"));
            }
		}

        [Bindable(true)]
        public string ProductSearchString
        {
            get { return _sProductSearchString; }
            set 
            { 
                _sProductSearchString = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ProductSearchString"));
            }
        }
        public long ProductGroupID { get; set; }

        public long ProductStyleID { get; set; }

        public YesNoType IsAccessoryKit
        {
            get { return _ynIsAccessoryKit; }
            set
            {
                _ynIsAccessoryKit = value;
                // Routes through AccessoryKit so a change to the enum raises the AccessoryKit
                // notification.
                this.AccessoryKit = value == YesNoType.Yes;
            }
        }

        public long Param_UOMID { get; set; }

		public long Sales_UOMID { get; set; }

		public long TaxRateID { get; set; }

        public YesNoType NonInventoryItem { get; set; }

		public List<cls_POSKitProduct> KitProducts { get; set; } = new();

		public List<cls_POSProductSearchResult> ProductSearchResults { get; set; } = new();
	}
}
