using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// Count entry for a stocktake line.
	/// </summary>
	public class cls_StocktakeEntry
	{
		public Int64 StocktakeLineID { get; set; }
		/// <summary>
		/// An Int64 count, while the line stores CountQty as a Double.
		/// </summary>
		public Int64 CountQty{ get; set; }

	}
}
