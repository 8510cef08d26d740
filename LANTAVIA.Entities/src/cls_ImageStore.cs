/*
 * Holds one stored image as raw bytes tied to a reference type and ID, with a document type, audit
 * stamps and an Active flag that defaults to Yes.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_ImageStore
{
    public long ID { get; set; }

    public long ReferenceTypeID { get; set; }

    public long ReferenceID { get; set; }

    public byte[] ImageContent { get; set; }

    public long EnteredByID { get; set; }

    public DateTime EnteredDate { get; set; }

    public long LastUserID { get; set; }

    public DateTime LastUpdated { get; set; }

    public YesNoType Active { get; set; } = YesNoType.Yes;

    public EImageDocType ImageDocType { get; set; }


    public string _ImageContent_VarName { get; set; } = "@ImageName";
}
