/*
 * Records one completed answer set with its time, vehicle type, question set, optional signature
 * image and answer lines.
 */
using System.Drawing;

namespace LANTAVIA.Entities
{
    public class cls_QA_Answer
    {
        public long ID { get; set; }
        public DateTime AnswerTime { get; set; }
        public long VehicleTypeID { get; set; }
        public long QuestionSetID { get; set; }
        public Image? SignatureImage { get; set; }
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<cls_QA_AnswerLine> AnswerLines { get; set; } = new List<cls_QA_AnswerLine>();
    }
}
