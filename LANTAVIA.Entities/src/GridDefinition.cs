using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity class for GridDefinition
    /// </summary>
    public class GridDefinition
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        public GridDefinition()
        {
            // Created here so callers can add columns at once without a null check.
            GridColumns = new();
        }

        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string SQLStatement { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool IncludeSummaryRow { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public bool ManualList { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public string OrderBy { get; set; }
        /// <summary>
        /// Gets/sets 
        /// </summary>
        public List<GridColumn> GridColumns { get; set; }
    }
}
