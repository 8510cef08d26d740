using LANTAVIA.Entities.Common.Import;
using System;

namespace LANTAVIA.Entities.Common.Import;

/// <summary>
/// Identifies properties that can be used to map data imported from external sources
/// </summary>
/// <param name="header">The column heading that will be used when importing</param>
/// <param name="mandatory">Whether this property is mandatory value. If a value is not mapped the import will not be possible</param>
[AttributeUsage(AttributeTargets.Property)]
public class ImportModelAttribute(string header, bool mandatory) : Attribute
{
    /// <summary>
    /// The column heading matched against the import file.
    /// </summary>
    public string Header { get; } = header;
    /// <summary>
    /// A mandatory property must be mapped before an import can proceed.
    /// </summary>
    public bool Mandatory { get; } = mandatory;
}
