/*
 * Per-job print options for MFGJobID: which sections to show, and whether the parts list and
 * operations each begin a new page.
 */
namespace LANTAVIA.Entities
{
    public class cls_MFGJobPrintSettings
    {
        public long MFGJobID { get; set; }
        public bool ShowPartsList { get; set; }
        public bool PartsListNewPage { get; set; }
        public bool ShowOperations { get; set; }
        public bool OperationsNewPage { get; set; }
        public bool ShowDiagram { get; set; }
    }
}
