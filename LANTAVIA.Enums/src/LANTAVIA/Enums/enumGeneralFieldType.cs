namespace LANTAVIA.Enums
{
    /// <summary>
    /// If a drop down list adds a special item like 'Blank' or '-Please Scroll -' you can use this enum to categorize the special item.
    /// Applies to wrCompareObjectValue_LANTAVIADropDownList
    /// </summary>
    public enum enumGeneralFieldType
    {
        /// <summary>
        /// The special item used as a value.
        /// </summary>
        ID,
        /// <summary>
        /// The special item used as a code.
        /// </summary>
        Code,
        /// <summary>
        /// The special item used as a description.
        /// </summary>
        Description,
        // Names the callers use for the members above.
        TextCode1 = Code, TextDescription2 = Description,
        // Members the callers use that the list above did not hold.
        NotSpecified = 3
    }
}
