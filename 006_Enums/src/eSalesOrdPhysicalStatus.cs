/// <summary>
/// Sales	/ Customer Order	:Status Physical
/// </summary>
public enum eSalesOrdPhysicalStatus
{
    /// <summary>
    /// The values are stored by number, so append new states after InTransit 10 rather than
    /// renumbering.
    /// </summary>
    Entered			    = 1,
    Confirmed		    = 2,
    PickJobGenerated    = 3,
    PartPicked		    = 4,
    Picked			    = 5,
    Despatched		    = 6,
    Delivered		    = 7,
    Cancelled		    = 8,
    Forecast		    = 9,
    InTransit           = 10,
    // Names the callers use for the members above.
    eORDER_DESPATCHED = Despatched
}
