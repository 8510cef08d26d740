/*
 * Pairs a user name with an integer category, keyed by ID.
 */
namespace LANTAVIA.Entities
{
    public class cls_UserCategory
    {
        public long ID { get; set; }
        public string UserName { get; set; } = "";
        public int Category { get; set; }
    }
}
