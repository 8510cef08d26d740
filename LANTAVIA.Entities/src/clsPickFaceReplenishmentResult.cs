/*
 * Collects integer counters and a list of error messages as one result object.
 */
namespace LANTAVIA.Entities;

public class clsPickFaceReplenishmentResult
{
    public int Result { get; set; }

    public int ReplenishmentsError { get; set; }

    public int StockMovementsCreated { get; set; }

    public int ReplenishmentsSkipped { get; set; }

    public int Exceptions { get; set; }

    /// <summary>
    /// Errors starts as an empty list, so callers can add to it without a null check.
    /// </summary>
    public List<string> Errors { get; set; } = new();
}
