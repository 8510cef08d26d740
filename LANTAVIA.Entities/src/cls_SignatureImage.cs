/*
 * Holds one signature image with its ID, reference, reference type and invoice link, using public
 * fields rather than properties.
 */
using System.Drawing;

namespace LANTAVIA.Entities
{
    public class cls_SignatureImage
    {
        public long ID;
        public Image ImageContent;
        public long ReferenceID;
        public EnumSignatureImageReferenceType ReferenceTypeEnum;
        public long InvoiceID;
        /// <summary>
        /// MemberwiseClone copies each field, so the clone shares the same Image object as the
        /// original.
        /// </summary>
        public cls_SignatureImage Clone()
        {
            return (cls_SignatureImage)this.MemberwiseClone();
        }
    }
}
