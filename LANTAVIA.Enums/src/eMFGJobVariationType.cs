/// <summary>
/// Three variation kinds numbered 0–2; FinishedProduct is 0 and so the default.
/// </summary>
public enum eMFGJobVariationType
{
    FinishedProduct = 0,
    Substitutions = 1,
    CompVariations = 2
}
