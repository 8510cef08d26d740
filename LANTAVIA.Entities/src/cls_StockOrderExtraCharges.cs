using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One extra charge applied to a stock order, holding quantity, rate, tax and total along with
    /// flags for manual and automatic population.
    /// </summary>
    public class cls_StockOrderExtraCharges
    {
		public Int64 ID { get; set; }
		/// <summary>
		/// Stock Order ID
		/// </summary>
		public Int64 StockOrderID { get; set; }

		/// <summary>
		/// Link to the charges recods
		/// </summary>
		public Int64 ChargeID { get; set; }

		/// <summary>
		/// Priority of this charge relative to the other charges on the same order.
		/// </summary>
		public int ChargePriority { get; set; }

		/// <summary>
		/// The qty of the charge
		/// </summary>
		public Decimal ChargeQuantity { get; set; }

		/// <summary>
		/// The tax
		/// </summary>
		public Int64 ChargeTaxID { get; set; }

		/// <summary>
		/// The tax rate
		/// </summary>
		public Double TaxRate { get; set; }
		/// <summary>
		/// Tax amount for the charge, held separately from the tax rate.
		/// </summary>
		public Double Tax { get; set; }

		/// <summary>
		/// The total of the charge.
		/// </summary>
		public Double ChargeTotal { get; set; }

		/// <summary>
		/// Flag to indicate the user has changed the cost
		/// </summary>
		public YesNoType ManualOverride { get; set; }

		/// <summary>
		/// Rate per unit of the charge; it is a decimal while the tax and total fields are doubles.
		/// </summary>
		public Decimal ChargeRate { get; set; }
		/// <summary>
		/// Charge UOM (to be used when charge grid is created)
		/// </summary>
		public Int64 ChargeUOMID { get; set; }

		/// <summary>
		/// ProductGroup to allow the charge filtering for the grid (to be used when grid is created)
		/// </summary>

		public Int64 ProductGroupID { get; set; }

		/// <summary>
		/// Auto populated flag
		/// </summary>
		public YesNoType AutoPopulated { get; set; }

		// this is not realy a comment but it cheaper way of getting this information then doing each time
		// it is acutally a charge desc.
		public string Comment { get; set; } = "";
		/// <summary>
		/// Underscore fields hold looked-up display values and are not part of the stored row.
		/// </summary>
		public string _ChargeCode = "";
		public string _ChargeDesc = "";

		/// <summary>
		/// Numeric context value saved with the automatic population record.
		/// </summary>
		public int AutoPopulatedByContext { get; set; }
		/// <summary>
		/// Declared as a public field rather than a property, unlike the members around it.
		/// </summary>
		public Int64 AutoPopulatedLinkID;

		/// <summary>
		/// Public field rather than a property; it holds a per-charge flag used only during
		/// processing.
		/// </summary>
		public bool _ApplyFuelLevy;
	}
}
