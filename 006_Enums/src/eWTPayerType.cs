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
    Other               = 4
}
