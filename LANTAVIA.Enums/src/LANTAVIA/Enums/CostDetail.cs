namespace LANTAVIA.Enums
{
    public enum CostDetail
    {
        /// <summary>
        /// OnforwardCost is 0, so it is the default.
        /// </summary>
        OnforwardCost = 0,
        PreForwardCost = 1,
        ShippingCost = 2,
        SubContractorCost = 3,
        LinehaulCost = 4,
        LocalCost = 5,
        ExtraCost = 6,
        // Names the callers use for the members above.
        Subcontractor = SubContractorCost, OnForwarding = OnforwardCost
    }
}
