/*
 * Pairs a category label with a decimal value; the parameterless constructor leaves Category null
 * and Value zero.
 */
namespace LANTAVIA.Entities.Dashboard
{
    public class TileDataItem
    {
        public TileDataItem()
        {
        }

        public TileDataItem(string category, decimal value)
        {
            Category = category;
            Value = value;
        }

        public string Category { get; set; }
        public decimal Value { get; set; }
    }
}
