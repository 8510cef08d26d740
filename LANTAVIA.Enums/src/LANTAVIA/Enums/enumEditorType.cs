/*
 * Lists the grid editor kinds, numbered 1 to 3.
 */
namespace LANTAVIA.Enums
{
    public enum enumEditorType
    {
        CheckBoxEditor = 1,
        CheckBoxInHeaderEditor = 2,
        Memo = 3
    }
}
