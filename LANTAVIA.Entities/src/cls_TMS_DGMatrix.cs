/*
 * Holds one matrix row that pairs two DG UN numbers with two DG class IDs, plus an _IsDeleted
 * marker.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DGMatrix
{
    public long ID { get; set; }
        
    public string DGUNIDNumber1 { get; set; } = "";
        
    public string DGUNIDNumber2 { get; set; } = "";
        
    public long DGClassID1 { get; set; }
        
    public long DGClassID2 { get; set; }

    public bool _IsDeleted { get; set; }
}
