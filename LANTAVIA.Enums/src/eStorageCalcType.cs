#region Enum

public enum eStorageCalcType
{
	/// <summary>
	/// This enum and eStorageCalculationType below are separate; do not convert values between them
	/// by number.
	/// </summary>
	VirtualPalletByProductBin	= 1,
	StorageUOM				    = 2,
	Cubic					    = 3,
	BinClass					= 4,
	ActualPallets				= 5,
	// Names the callers use for the members above.
	SumBinClassUsage = BinClass, SumCubic = Cubic,
	// Members the callers use that the list above did not hold.
	SumProductQty = 6, PalletRentalRate = 7
}

public enum eStorageCalculationType
{
    /// <summary>
    /// Undefined 0 covers unset values; 5 and 6 are unused, and StorageUOM is 7.
    /// </summary>
    Undefined   = 0,
    BinUsage    = 1,
    Volume      = 2,
    Weight      = 3,
    PalletUsage = 4,

    StorageUOM = 7
}

public enum eStorageCalculationMethod
{
    /// <summary>
    /// Undefined 0 covers unset values.
    /// </summary>
    Undefined = 0,
    PerDay = 1,
    General = 2,
    Pallet = 3
}

public enum eStorageChargeType
{
    /// <summary>
    /// Each name gives the charge basis, with the secondary key after the underscore.
    /// </summary>
    ProductGroup_BinType    = 1,
    ProductGroup            = 2,
    BinType                 = 3,
    General_None            = 4,
    PackageType             = 5,
    Pallets_None            = 6,
    ProductStorageUOM       = 7
}

#endregion Enum
