/// <summary>
/// Numbers the transaction kinds logged against records: creation and update, reservations, picks,
/// sign-outs and sign-ins, putaways, transfers and process runs from 1 to 16, plus Action at 20.
/// </summary>
public enum eRMS_TransactionType
{
    Create                      = 1,
    Update                      = 2,
    ResEntry                    = 3,
    ResEdit                     = 4,
    ResCancel                   = 5,
    Pick                        = 6,
    Signout                     = 7,
    Signin                      = 8,
    PutAway                     = 9,
    TfrEntry                    = 10,
    TfrDespatch                 = 11,
    TfrReceipt                  = 12,
    TfrComplete                 = 13,
    TfrCancel                   = 14,
    PickProcess                 = 15,
    PutAwayProcess              = 16,

    /// <summary>
    /// Action stands alone at 20, leaving 17 to 19 free.
    /// </summary>
    Action                      = 20,

    /// <summary>
    /// Each Descendant member equals its base action plus 100, e.g. ResEntry 3 becomes 103 and
    /// PutAwayProcess 16 becomes 116. Create, Update and Action have no descendant form, and 117
    /// goes to Transfer_Multiple_Locations, which has no base at 17.
    /// </summary>
    ResEntryDescendant          = 103,
    ResEditDescendant           = 104,
    ResCancelDescendant         = 105,
    PickDescendant              = 106,
    SignoutDescendant           = 107,
    SigninDescendant            = 108,
    PutAwayDescendant           = 109,
    TfrEntryDescendant          = 110,
    TfrDespatchDescendant       = 111,
    TfrReceiptDescendant        = 112,
    TfrCompleteDescendant       = 113,
    TfrCancelDescendant         = 114,
    PickProcessDescendant       = 115,
    PutAwayProcessDescendant    = 116,
    // Members the callers use that the list above did not hold.
    Transfer_Multiple_Locations = 117
}
