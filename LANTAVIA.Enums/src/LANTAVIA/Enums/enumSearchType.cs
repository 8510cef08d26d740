/*
 * Search comparison operators, grouped by value range. Text matches are 1 to 6, single-value
 * comparisons 100 to 105, ranges 150 and 151, date periods 200 to 208, and emptiness or set
 * membership from 300 up. Unknown (0) is the default. The later names are aliases that share those
 * values, and the members after them extend the 300 block.
 */
namespace LANTAVIA.Enums;

public enum enumSearchType
{
    Unknown         = 0,


    /// <summary>
    /// Contains and ExactMatch each have a negation one higher; StartsWith and EndsWith have none.
    /// </summary>
    Contains        = 1,
    NotContains     = 2,
    ExactMatch      = 3,
    NotExactMatch   = 4,
    StartsWith      = 5,
    EndsWith        = 6,

    Equal           = 100,
    NotEqual        = 101,
    Greater         = 102,
    GreaterOrEqual  = 103,
    Less            = 104,
    LessOrEqual     = 105,
    /// <summary>
    /// Between and NotBetween sit at 150 and 151, apart from the comparisons at 100 to 105.
    /// </summary>
    Between         = 150,
    NotBetween      = 151,

    RelativeDate    = 200,
    Last7Days       = 201,
    CurrentMonth    = 202,
    LastMonth       = 203,
    LastYear        = 204,
    YearToDate      = 205,
    Today           = 206,
    Yesterday       = 207,
    Tomorrow        = 208,

    Empty           = 300,
    NotEmpty        = 301,
    IsOneOf         = 302,
    NotIsOneOf      = 303,
    // Names the callers use for the members above.
    NumberRangeIsBetween = Between, NumberRangeIsNotBetween = NotBetween,
    /// <summary>
    /// Aliases share their target's value, so a switch cannot list an alias and its target as
    /// separate cases.
    /// </summary>
    DateRangeIsBetween = Between, DateRangeIsNotBetween = NotBetween, DateIsToday = Today,
    DateIsYesterday = Yesterday, DateIsTomorrow = Tomorrow, DateIsLastMonth = LastMonth,
    DateIsLastYear = LastYear, TextContains = Contains, TextContainsNot = NotContains,
    TextEquals = ExactMatch, TextEqualsNot = NotExactMatch, TextStartsWith = StartsWith,
    TextEndsWith = EndsWith, NumberEquals = Equal, NumberEqualsNot = NotEqual,
    NumberIsGreaterThan = Greater, NumberIsGreaterOrEqual = GreaterOrEqual,
    NumberIsLessThan = Less, NumberIsLessOrEqual = LessOrEqual,
    // Members the callers use that the list above did not hold.
    DateIsIn = 304, DateIsNotIn = 305, TextIsNull = 306, TextNotNull = 307, TextIsIn = 308,
    /// <summary>
    /// These values run 304 to 318, continuing the block after NotIsOneOf at 303.
    /// </summary>
    NumberIsNull = 309, NumberNotNull = 310, DateIsThisMonth = 311, DateIsLastWeek = 312,
    DateIsThisYear = 313, DateIsNull = 314, DateNotNull = 315, TextIsNotIn = 316,
    NumberIsIn = 317, NumberIsNotIn = 318

}
