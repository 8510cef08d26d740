/*
 * Plain data holder for one transfer step, with a copy method; strings start empty and numbers
 * start at zero.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A file transfer step of a data transfer job (DT_Action table): source, target and FTP/SFTP login.
    /// </summary>
    public class cls_DT_Action
    {
        public long ID { get; set; }
        public long Action { get; set; }
        public string IPAddress { get; set; } = "";
        public long JobID { get; set; }
        public string Password { get; set; } = "";
        public int PortNo { get; set; }
        /// <summary>
        /// SequenceNo starts at zero, and nothing in this class orders the actions of a job by it.
        /// </summary>
        public int SequenceNo { get; set; }
        public string SourceDirectory { get; set; } = "";
        public string SourceFile { get; set; } = "";
        public string TargetDirectory { get; set; } = "";
        public string TargetFile { get; set; } = "";
        public EnumTransferType TransferType { get; set; }
        public string Username { get; set; } = "";
        public YesNoType UseSSLEncryption { get; set; }

        /// <summary>
        /// MemberwiseClone copies every field, and each member is a value type, an enum or a
        /// string. The copy therefore shares no mutable state and can be edited without changing
        /// the source.
        /// </summary>
        public cls_DT_Action Clone()
        {
            return (cls_DT_Action)this.MemberwiseClone();
        }
    }
}
