/*
 * The underlying type is long, so a cast from this enum gives a long, not an int.
 */
namespace LANTAVIA.Enums
{
    public enum enumDeliveryChargeReferenceType : long
    {
        Debtor = 1,
        SenderReceiver = 2
    }
}
