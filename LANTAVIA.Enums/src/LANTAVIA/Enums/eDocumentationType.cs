/*
 * Kinds of documentation entry, numbered one to six, with Other set apart at nine.
 */
namespace LANTAVIA.Enums
{
    public enum EDocumentationType //enumNumDocType
    {
        UserManual = 1,
        HowTo = 2,
        Menu = 3,
        Form = 4,
        Parameter = 5,
        ClientPref = 6,
        Other = 9
    }
}
