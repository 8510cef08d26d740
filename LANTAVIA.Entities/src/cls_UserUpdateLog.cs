/*
 * Logs who made which kind of update to a referenced record, and when. The user name and name are
 * held as extra text that defaults to empty.
 */
namespace LANTAVIA.Entities;

public class cls_UserUpdateLog
{
    public long ID { get; set; }

    public long ReferenceTypeID { get; set; }

    public long ReferenceID { get; set; }

    public long ReferenceSubID { get; set; }

    public long UserUpdateTypeID { get; set; }

    public DateTime UpdateDate { get; set; }

    public long UpdateUserID { get; set; }


    public string _Username { get; set; } = string.Empty;

    public string _Name { get; set; } = string.Empty;
}
