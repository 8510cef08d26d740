/// <summary>
/// Three property section groups, numbered one to three, declared in the global namespace.
/// </summary>
public enum ePropertySectionGroup
{
    FinishedStock   = 1,
    Packaging       = 2,
    RawMaterials    = 3
    
}
