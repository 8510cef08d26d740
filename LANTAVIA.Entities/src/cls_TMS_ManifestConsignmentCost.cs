/*
 * Holds one consignment's cost on a manifest, with underscore-prefixed members carrying revenue,
 * weight, apportioning and status figures. The static ToDataView flattens a dictionary of cost
 * lists into a DataTable whose columns mirror every public property, and returns its default view.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Reflection;

namespace LANTAVIA.Entities
{
	public class cls_TMS_ManifestConsignmentCost
	{
		#region property declarations

		public long ID { get; set; }
		public long ManifestID { get; set; }
		public long ConsignmentID { get; set; }
		public double Cost { get; set; }
		public int Override { get; set; }
		public DateTime DateUpdated { get; set; }

		public decimal ManifestRevenue { get; set; }

		public double _SubcontractorCost { get; set; }
		public double _ConsignmentRevenue { get; set; }
		public double _ConsignmentChargeWeight { get; set; }
		public double _ConsignmentTotalCosts { get; set; }
		public long _Valid { get; set; }
		public string _Status { get; set; }
		public YesNoType _AllItemsManifested { get; set; }
		public decimal _ItemsChargeWeight { get; set; }
		public decimal _ConsignmentWeight { get; set; }
		public decimal _ApportionPercent { get; set; }
		public decimal _ConsignmentLegCost { get; set; }
		public decimal _ManifestTotalConsignmentRevenue { get; set; } = 0;
		public decimal _ManifestApportionPercent { get; set; } = 0;
		public string _ManifestNumber { get; set; } = "";
		/// <summary>
		/// Writes one row per cost in every list, across all keys; the dictionary keys themselves
		/// are not written, and an empty dictionary gives a view with columns but no rows.
		/// </summary>
		public static DataView ToDataView(Dictionary<long, List<cls_TMS_ManifestConsignmentCost>> dicManifestCost)
		{
			try
			{
				// create the table
				DataTable dt = new DataTable("Table");
				// Columns come from the public properties of the type found by reflection, named and
				// typed after each property.
				PropertyInfo[] pi = null;

				pi = typeof(cls_TMS_ManifestConsignmentCost).GetProperties();

				// create the columns for our table
				foreach (PropertyInfo pinfo in pi)
				{
					dt.Columns.Add(pinfo.Name, pinfo.PropertyType);
				}

				// populate it with values
				foreach (var key in dicManifestCost.Keys)
				{
					foreach (var ManifestCost in dicManifestCost[key])
					{
						DataRow row = dt.NewRow();
						foreach (PropertyInfo pinfo in pi)
						{
							row[pinfo.Name] = pinfo.GetValue(ManifestCost, null);
						}
						dt.Rows.Add(row);
					}
				}

				// return the data view
				return dt.DefaultView;
			}
			catch (Exception ex)
			{
				// Any exception, such as from a null dictionary or a null list inside it, ends in
				// a null return, so callers must check for null before using the view.
				return null;
			}
		}
		#endregion
	}
}
