/*
 * Chooses between the short (1) and the long (2) product description.
 */
namespace LANTAVIA.Enums
{
    public enum enmProductDescription
    {
        ShortDescription = 1,
        LongDescription = 2
    }
}
