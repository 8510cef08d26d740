/*
 * Lists the kinds of task action; SendManifest, at 1, is the only kind.
 */
namespace LANTAVIA.Enums
{
    public enum eTaskActionType
    {
        SendManifest = 1
    }
}
