/*
 * Defines an import template for a debtor: the file structure and type, the import type and a list
 * of column mappings. A new instance starts as a Flat CSV Consignment import with Active set to 1.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_ImportTemplate
	{
		public long ID { get; set; }
		public long DebtorId { get; set; }
		public ImportFileStructure FileStructure { get; set; } = ImportFileStructure.Flat;
		public ImportFileType FileType { get; set; } = ImportFileType.CSV;
		public string Name { get; set; } = "";
		public ImportType ImportType { get; set; }  = ImportType.Consignment;
		public int Active { get; set; } = 1;
		public int IsDefault { get; set; }
		/// <summary>
		/// Unlike the other strings here, GroupByColumnName has no initializer and stays null until
		/// it is set.
		/// </summary>
		public string GroupByColumnName { get; set; }
		/// <summary>
		/// The list starts empty, so callers can add mappings straight away.
		/// </summary>
		public List<cls_ImportTemplateMapping> Mapping { get; set; } = new List<cls_ImportTemplateMapping>();
		public DateTime CreatedDate { get; set; }
		public DateTime LastUpdated { get; set; }
		public long LastUpdatedBy { get; set; }
	}
}
