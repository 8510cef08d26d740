/// <summary>
/// Twelve property groups numbered 1–12 with no gaps; 0, the default, has no name.
/// </summary>
public enum ePropertyCategoryGroup
{
    Allergens = 1,
    Client = 2,
    General = 3,
    HACCP = 4,
    Manufacture = 5,
    Microbiological = 6,
    Nutritional = 7,
    Packaging = 8,
    Physical_Chemical = 9,
    Quality = 10,
    Supplier = 11,
    Scales = 12
}
