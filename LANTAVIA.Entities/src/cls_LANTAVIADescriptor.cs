/*
 * Defines an attribute carrying a description string, which is empty unless the constructor
 * receives one.
 */
namespace LANTAVIA.Entities;

public class cls_LANTAVIADescriptor : Attribute
{
    public cls_LANTAVIADescriptor() { Description = "";}
    public cls_LANTAVIADescriptor(string sDescription) { Description = sDescription;}
    
    public string Description { get; set; }
}
