/*
 * Lists what a trigger refers to; ManifestLine, at 1, is the only choice.
 */
namespace LANTAVIA.Enums
{
    public enum e_TriggerReferenceType
    {
        ManifestLine = 1,
    }
}
