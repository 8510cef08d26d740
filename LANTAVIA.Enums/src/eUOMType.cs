public enum eUOMType
{
	/// <summary>
	/// Unknown 0 covers unset values; the numbers do not group units by kind, for example Tonne is
	/// 15.
	/// </summary>
	Unknown			= 0,
	Pallet			= 1,
	Kilogram        = 2,
	Litres          = 3,
	Cubic			= 4,
	Gram			= 5,
	Milligram		= 6,
	KiloJoule		= 7,
	Metres	        = 8,
	SquareMetres	= 9,
	PalletSpaces	= 10,
	HalfPallet		= 11,
	Line			= 12,
	Count			= 13,
	Kilolitres		= 14,
    Tonne           = 15,
    IBC             = 16,
	// A unit whose quantity varies by line.
	VaryingBy = 17,
	// Names the callers use for the members above.
	Weight_KG = Kilogram, TONNES = Tonne, M3 = Cubic, Weight = Kilogram, Volume = Cubic,
	PALLET_SINGLE = Pallet, Each = Count,
	// Members the callers use that the list above did not hold.
	CASE_SINGLE = 18, MIXED_Pallet_And_Cases = 19
}
