/*
 * Carries a secret and its QR code image as base64 text.
 */
namespace LANTAVIA.Entities
{
    public class cls_Mfa_SetupResult
    {
        public string Secret { get; set; } = "";
        public string QrCodeBase64 { get; set; } = ""; // image/png base64
    }
}
