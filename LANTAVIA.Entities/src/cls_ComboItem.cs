/*
 * Pairs a shown text with a hidden value for use as a list item.
 */
namespace LANTAVIA.Entities
{
    /// <summary>
    /// General class that can be used with combo box items
    /// </summary>
    public class cls_ComboItem
    {
        #region ----- Properties -----
        public string DisplayValue { get; set; }
        public string HiddenValue { get; set; }
        #endregion

        #region ----- Constructors -----
        public cls_ComboItem(string sDisplayValue, string sHiddenValue)
        {
            this.DisplayValue = sDisplayValue;            
            this.HiddenValue = sHiddenValue;
        }


        #endregion

        /// <summary>
        /// Any code that turns the item into text gets DisplayValue rather than the type name. A
        /// null DisplayValue yields null.
        /// </summary>
        public override string ToString()
        {
            return DisplayValue;
        }

    }
}
