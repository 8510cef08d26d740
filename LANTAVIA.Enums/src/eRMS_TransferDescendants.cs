/// <summary>
/// Transfer scope runs from All at two down to the negative values NA and Descendant.
/// </summary>
public enum eRMS_TransferDescendants
{
    All         = 2,
    Location    = 1,
    No          = 0,
    NA          = -1,
    Descendant  = -2
}
