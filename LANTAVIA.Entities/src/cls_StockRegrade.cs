using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// Represents a stock regrade entity.
	/// </summary>
	public class cls_StockRegrade
	{
		/// <summary>
		/// Gets or sets the ID of the stock regrade.
		/// </summary>
		public Int64 ID { get; set; }

		/// <summary>
		/// Gets or sets the regrade number.
		/// </summary>
		public string RegradeNo { get; set; } = "";

		/// <summary>
		/// Gets or sets the date of the regrade.
		/// </summary>
		public DateTime RegradeDate { get; set; }

		/// <summary>
		/// Gets or sets the purchase order ID.
		/// </summary>
		public Int64 PurchaseOrderID { get; set; }

		/// <summary>
		/// Gets or sets the batch card ID.
		/// </summary>
		public Int64 BatchCardID { get; set; }

		/// <summary>
		/// Gets or sets the MFG job ID.
		/// </summary>
		public Int64 MFGJobID { get; set; }

		/// <summary>
		/// Gets or sets the warehouse ID.
		/// </summary>
		public Int64 WarehouseID { get; set; }

		/// <summary>
		/// Gets or sets the product ID.
		/// </summary>
		public Int64 ProductID { get; set; }

		/// <summary>
		/// Gets or sets the product group ID.
		/// </summary>
		public Int64 ProductGroupID { get; set; }

		/// <summary>
		/// Gets or sets the customer ID.
		/// </summary>
		public Int64 CustomerID { get; set; }

		/// <summary>
		/// Gets or sets the principal ID.
		/// </summary>
		public Int64 PrincipalID { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether only own stock should be considered.
		/// </summary>
		public YesNoType OnlyOwnStock { get; set; }

		/// <summary>
		/// Gets or sets the reason ID.
		/// </summary>
		public Int64 ReasonID { get; set; }

		/// <summary>
		/// Gets or sets the notes.
		/// </summary>
		public string Notes { get; set; } = "";

		/// <summary>
		/// Gets or sets the ID of the person who entered the regrade.
		/// </summary>
		public Int64 EnteredByID { get; set; }

		/// <summary>
		/// Gets or sets the date the regrade was entered.
		/// </summary>
		public DateTime DateEntered { get; set; }

		/// <summary>
		/// Gets or sets the stock notes ID.
		/// </summary>
		public Int64 StockNotesID { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether packages are used.
		/// </summary>
		public bool _UsePackages { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether ungraded items should be shown.
		/// </summary>
		public YesNoType _ShowUngraded { get; set; }

		/// <summary>
		/// Gets or sets the list of stock regrade lines.
		/// </summary>
		public List<cls_StockRegradeLine> StockRegradeLines { get; set; } = new List<cls_StockRegradeLine>();
	}
}
