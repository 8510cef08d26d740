/*
 * Places one available event field in a notification setup for a debtor or sender/receiver, with
 * its alias, export format, indent level and position.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A field chosen for an event notification setup (EventFieldSetup table).
    /// </summary>
    public class cls_EventFieldSetup
    {
        public long ID { get; set; }
        public string Alias { get; set; } = "";
        public string Attributes { get; set; } = "";
        public long DebtorID { get; set; }
        public long EventFieldID { get; set; }
        public long EventSetupID { get; set; }
        public long EventTypeID { get; set; }
        public string ExportFormat { get; set; } = "";
        public int IndentLevel { get; set; }
        /// <summary>
        /// This class neither renumbers positions nor rejects two fields that have the same
        /// OrderPosition.
        /// </summary>
        public int OrderPosition { get; set; }
        public long SenderReceiverID { get; set; }
        public bool _Deleted { get; set; }
        public string _FieldName { get; set; } = "";
    }
}
