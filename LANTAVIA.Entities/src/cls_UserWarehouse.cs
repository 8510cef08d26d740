/*
 * Plain link between a user and a warehouse, with a deletion flag and no sync attributes.
 */
using System.Dynamic;

namespace LANTAVIA.Entities
{
    public class cls_UserWarehouse
    {
		public long ID { get; set; }
		public long UserID { get; set; }
		public long WarehouseID { get; set; }
		public bool IsDeleted { get; set; }

		public cls_UserWarehouse()
		{
		}
	}
}
