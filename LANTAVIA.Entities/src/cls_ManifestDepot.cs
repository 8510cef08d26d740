/*
 * Pairs a from-depot ID with a to-depot ID; both default to 0.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
	public class cls_ManifestDepot
	{
		public long FromDepotID { get; set; }
		public long ToDepotID { get; set; }
	}
}
