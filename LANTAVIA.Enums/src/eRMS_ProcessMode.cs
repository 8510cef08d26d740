/// <summary>
/// Six processing modes, one to six, pairing Pick and PutAway with their process forms.
/// </summary>
public enum eRMS_ProcessMode
{
    Pick            = 1,
    Signout         = 2,
    Signin          = 3,
    PutAway         = 4,
    PickProcess     = 5,
    PutAwayProcess  = 6
}
