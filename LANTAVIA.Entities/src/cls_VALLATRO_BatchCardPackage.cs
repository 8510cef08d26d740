/*
 * Links a batch card to a package and a package number by id only.
 */
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardPackage
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long PackageID { get; set; }
        public long PackageNumberID { get; set; }
        #endregion DAO data
    }
}
