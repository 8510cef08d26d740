/*
 * OperatorOR has no number written, so it takes 1, the value after OperatorAND's 0.
 */
namespace LANTAVIA.Enums
{
    public enum e_OperatorType
    {
        OperatorAND = 0,
        OperatorOR
    }
}
