namespace LANTAVIA.Enums
{
    /// <summary>
    /// In the REVERSE conditions, the column is looked for inside the value, not the value inside
    /// the column.
    /// </summary>
    public enum enumBuiltInCondition
    {
        CONTAINS = 1,                      // a like '%value%'
        EQUAL_TO = 2,                      // a = value
        LESS_THAN = 3,                     // a < value
        LESS_OR_EQUAL = 4,                 // a <= value
        GREATER_THAN = 5,                  // a > value
        GREATER_OR_EQUAL = 6,              // a >= value
        BEGIN_WITH = 7,                    // a like 'value%'
        END_WITH = 8,                      // a like '%value'
        NOT_EQUAL_TO = 9,                  // a <> value
        NOT_CONTAIN = 10,                  // a not like '%value%'
        /// <summary>
        /// Matches exact values and also any value containing the text.
        /// </summary>
        EXACT_OTHERWISE_LIKE = 11,          // a = value OR a like '%value%'
        REVERSE_CONTAINS = 12,              // 'value' like '%' + a + '%'
        REVERSE_BEGIN_WITH = 13, // 'value' like a + '%'
        // Members the callers use that the list above did not hold.
        aNULL = 14
    }
}
