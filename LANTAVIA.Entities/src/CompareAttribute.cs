namespace LANTAVIA.Entities;

/// <summary>
/// Marks a class, property or field to be skipped when objects are compared.
/// </summary>
[AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field)]
public class CompareAttribute : Attribute
{
    /// <summary>
    /// Ignores the property for comparison
    /// </summary>
    public bool Ignore { get; set; }
}

public class clsAttributeResults
{
    /// <summary>
    /// Checks if the top level object is ignored.
    /// </summary>
    /// <param name="obj"></param>
    /// <returns></returns>
    public static bool IsIgnore(object obj)
    {
        if (obj == null)
        {
            return false;
        }

        // Uses dynamic, so obj must offer GetCustomAttributes, such as a Type or PropertyInfo;
        // passing another object throws at runtime.
        foreach (object attribute in ((dynamic)obj).GetCustomAttributes(true))
        {
            // Matches on the type name only, so any attribute class named CompareAttribute passes
            // this test, and the cast after it throws if it is not this one.
            if (attribute.GetType().Name == "CompareAttribute")
            {
                if (((CompareAttribute)attribute).Ignore)
                {
                    return true;
                }
            }
        }


        return false;
    }
}
