/*
 * Entity for a stored image with its name, file name, bytes, dimensions, size, release type,
 * active flag and audit fields. It is not a sync entity.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Image business entity class that maps to the [Images] table
    /// </summary>
    public class cls_Images
    {
        #region ----- Properties -----
        public long ID { get; set; } = 0;
        public string Name { get; set; } = "";
        public string Filename { get; set; } = "";
        /// <summary>
        /// Has no initialiser, so it is null until content is assigned.
        /// </summary>
        public Byte[] ImageContent { get; set; }
        public String _ImageContent_VarName { get; set; } = "@ImageName";
        public double Width { get; set; } = 0;
        public double Height { get; set; } = 0;
        public double Size { get; set; } = 0;
        public long ReleaseTypeID { get; set; } = 0;
        /// <summary>
        /// Defaults to Be_Yes, so a newly built image is active.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Be_Yes;
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long EnteredByID { get; set; }
        public DateTime DateEntered { get; set; }
        #endregion

        #region ----- Constructors -----
        public cls_Images()
        {
        }
        #endregion
    }
}
