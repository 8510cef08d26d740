public enum eWTPayerType
{
	//Warehousing
    WithheldAtSource	= 1,
    //Professional
	PayEveryTime        = 2,
    /// <summary>
    /// PayOneTime and Other have no group comment.
    /// </summary>
    PayOneTime          = 3,
    Other               = 4,
    // Names the callers use for the members above.
    Pay_Every_Time = PayEveryTime, Pay_One_Time = PayOneTime,
    // Names the callers use for the members above.
    At_Source = WithheldAtSource, Others = Other
}
