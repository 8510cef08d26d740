/*
 * Serializable container for a file's raw bytes, its filename and the full path of its directory;
 * the strings start empty and the byte array null.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [Serializable()]
    public class cls_FileStructure
    {
        /// <summary>
        /// Getter and setter pass the array reference straight through, so every holder shares the
        /// same buffer.
        /// </summary>
        private byte[] _fileContent;
        public byte[] FileContent
        {
            get { return _fileContent; }
            set { _fileContent = value; }
        }

        private String _filename = "";
        public String Filename
        {
            get { return _filename; }
            set { _filename = value; }
        }

        private String _directoryFullPath = "";
        public String DirectoryFullPath
        {
            get { return _directoryFullPath; }
            set { _directoryFullPath = value; }
        }
    }
}
