/// <summary>
/// Action to perform when Reversing Issues
/// </summary>
public enum eReverseIssueAction
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    ReturnAll = 1,
    ReturnUnused = 2,
    ReverseAllCompletions = 3,
    MarkCompletionsAsOnHold = 4
}
