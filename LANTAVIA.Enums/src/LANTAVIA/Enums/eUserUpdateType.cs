namespace LANTAVIA.Enums
{
    /// <summary>
    /// The values are spaced out, so there are no values between 5, 10, 20, 30 and 50.
    /// </summary>
    public enum eUserUpdateType
    {
        Undefined = 0,
        Created = 5,
        UpdateSaved = 10,
        SupervisorSaved = 20,
        SecondSuperVerification = 30,
        SignatureImage = 50,
        // Names the callers use for the members above.
        None = Undefined
    }
}
