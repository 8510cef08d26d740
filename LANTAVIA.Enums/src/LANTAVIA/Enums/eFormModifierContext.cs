/*
 * Context a form modifier runs in: None, which is zero and the default, or POS.
 */
namespace LANTAVIA.Enums
{
    public enum EFormModifierContext
    {
        None = 0,

        POS = 1
    }
}
