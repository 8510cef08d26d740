/*
 * Holds a warehouse put-away as plain properties: a header with its dates, status, warehouse, bin,
 * product and related job and order IDs, plus two child lists, Lines and BatchBins, whose items
 * carry a PutAwayID back to the header. Only the header implements ICloneable. Its Clone copies
 * every scalar property and gives the copy its own lists, but those lists hold the same child
 * objects, so editing a line or batch bin through either header changes both. Strings default to
 * empty and most dates to DateTime.MinValue, so unset values read as empty rather than null.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_WMS_PutAway : ICloneable
    {
        public long ID { get; set; } 
        public string PutAwayNo { get; set; } = ""; 
        public DateTime PutAwayDate { get; set; } = DateTime.MinValue; 
        public long StatusID { get; set; } 

        public long WarehouseID { get; set; } 
        public long BinLocationID { get; set; } 
        public long PrincipalID { get; set; } 
        public long ProductID { get; set; } 
        public long ProductGroupID { get; set; } 
        public long MfgJobID { get; set; } 
        public long BatchCardID { get; set; } 
        public long StockOrderID { get; set; } 
        public long PurchaseOrderID { get; set; } 

        public Enums.e_SystemType SystemType { get; set; } 

        public DateTime LastUpdated { get; set; } = DateTime.MinValue; 
        public long LastUserID { get; set; } 
        public DateTime DateEntered { get; set; } = DateTime.MinValue; 
        public long EnteredByID { get; set; } 
        public string Instructions { get; set; } = ""; 
        public Enums.YesNoType PrintedFlag { get; set; } 
        public long AssignedToID { get; set; } 

        public object Clone()
        {
            // MemberwiseClone copies all scalar values but would leave both objects pointing at
            // the same two lists. The next two lines replace those lists so that adding or
            // removing children on the copy leaves this instance's lists untouched.
            cls_WMS_PutAway f = (cls_WMS_PutAway)MemberwiseClone();
            f.Lines = new List<cls_WMS_PutAwayLine>();
            f.BatchBins = new List<cls_WMS_PutAwayBatchBin>();
            // Items are added by reference, not cloned: with one line in Lines, both objects then
            // hold that same cls_WMS_PutAwayLine instance.
            foreach (cls_WMS_PutAwayLine c in Lines)
            {
                f.Lines.Add(c);
            }
            foreach (cls_WMS_PutAwayBatchBin c in BatchBins)
            {
                f.BatchBins.Add(c);
            }
            return f;
        }

        //Child Arrays
        public List<cls_WMS_PutAwayLine> Lines { get; set; } = new List<cls_WMS_PutAwayLine>();
        public List<cls_WMS_PutAwayBatchBin> BatchBins { get; set; } = new List<cls_WMS_PutAwayBatchBin>();
    }

    /// <summary>
    /// One batch-level placement for a put-away, tied back by PutAwayID, with its own PackageLines
    /// list. MixName has no initializer and starts null, unlike the other strings here.
    /// </summary>
    public class cls_WMS_PutAwayBatchBin
    {
        public long ID { get; set; } 
        public long PutAwayID { get; set; } 
        public long PrincipalID { get; set; } 
        public long ProductID { get; set; } 
        public long GradeID { get; set; } 
        public DateTime UseByDate { get; set; } = DateTime.MinValue; 
        public DateTime MfgDate { get; set; } = DateTime.MinValue; 
        public string SerialBatch { get; set; } = ""; 
        public double StockQty { get; set; } 
        public double PickedQty { get; set; } 
        public long BinLocationID { get; set; } 
        public long UOMID { get; set; } 
        public long PackageID { get; set; } 
        public string MixName { get; set; } 
        public int IssueNo { get; set; } 
        public long StockNotesID { get; set; } 
        public List<cls_WMS_PackageLine> PackageLines { get; set; } = new List<cls_WMS_PackageLine>();
        public string _StockNotesText{ get; set; } = "";
    }

    public class cls_WMS_PutAwayLine 
    {
        public long ID { get; set; } 
        public long ProductID { get; set; } 
        public long UOMID { get; set; } 
        public double StockQty { get; set; } 
        public double PickedQty { get; set; } 
        public long PutAwayID { get; set; } 
        public long PrincipalID { get; set; } 
    }
}
