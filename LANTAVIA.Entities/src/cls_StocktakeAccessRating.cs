using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// Links one access rating to a stocktake.
	/// </summary>
	public class cls_StocktakeAccessRating
	{
		public long ID { get; set; }
		public long AccessRatingID { get; set; }
		public long StocktakeID { get; set; }
	}
}
