/*
 * Holds one service job on a fleet item, with its dates, in and out odometers, location, notes,
 * lines and processes. ServiceJobProcesses, ServiceJobLines and _ItemsForAttention all start null,
 * so code must create them before adding entries.
 */
using LANTAVIA.Enums;
using System.Collections;
using System.Collections.Generic;

namespace LANTAVIA.Entities;

public class cls_TMS_ServiceJob
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public string JobNumber { get; set; } = "";
    public string Reference { get; set; } = "";
    public long StatusID { get; set; }
    public long PriorityID { get; set; }
    public long FleetID { get; set; }
    public DateTime JobDate { get; set; }
    public DateTime StartDate { get; set; }
    public DateTime EndDate { get; set; }
    public long ActOdometerIn { get; set; }
    public long ActOdometerOut { get; set; }
    public long IndOdomoterIn { get; set; }
    public long IndOdometerOut { get; set; }
    public long Warranty { get; set; }
    public long LocationID { get; set; }
    public string Contact { get; set; } = "";
    public long LoginID { get; set; }
    public string Notes { get; set; } = "";
    public DateTime LastUpdated { get; set; }
    /// <summary>
    /// A non-generic SortedList keeps its entries ordered by key and returns values as object, so
    /// readers must cast them.
    /// </summary>
    public SortedList ServiceJobProcesses { get; set; } = null;
    public cls_TMS_ServiceJobLine[] ServiceJobLines { get; set; }
    public long _WarehouseID { get; set; }
    public double _PreviousStatusNumeric { get; set; }
    /// <summary>
    /// _StatusCode and _StatusDescription have no initializer and start null, unlike the location
    /// strings below.
    /// </summary>
    public string _StatusCode { get; set; }
    public string _StatusDescription { get; set; }
    public double _StatusNumeric { get; set; }
    public int _NewFleetStatus { get; set; }
    public string JobDescription { get; set; } = "";
    /// <summary>
    /// Keyed by long; each cls_ItemForAttentionSelection value carries Original and Deleted flags.
    /// </summary>
    public Dictionary<long, cls_ItemForAttentionSelection> _ItemsForAttention { get; set; } = null;
    public YesNoType NHVRLabelVerifiedFlag { get; set; }

    public string _LocationCode { get; set; } = "";
    public string _LocationDescription { get; set; } = "";
}
