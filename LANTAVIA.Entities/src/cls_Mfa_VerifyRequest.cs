/*
 * Carries a secret and a code to check against it; both start empty.
 */
namespace LANTAVIA.Entities
{
    public class cls_Mfa_VerifyRequest
    {
        public string Secret { get; set; } = ""; // Base32
        public string Code { get; set; } = ""; // 6 digits
    }
}
