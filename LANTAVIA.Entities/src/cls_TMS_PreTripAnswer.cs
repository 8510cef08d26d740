/*
 * Holds one set of pre-trip answers for a vehicle type and question set, with its answer lines and
 * an optional signature image.
 */
namespace LANTAVIA.Entities;
    
public class cls_TMS_PreTripAnswer
{
    public long ID { get; set; }
        
    public DateTime AnswerTime { get; set; }
        
    public long VehicleTypeID { get; set; }
        
    public long QuestionSetID { get; set; }

    public List<cls_TMS_PreTripAnswerLine> AnswerLines { get; set; } = new();

    public System.Drawing.Image? SignatureImage { get; set; }
}
