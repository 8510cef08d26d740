namespace LANTAVIA.Enums
{
    /// <summary>
    /// Client items are grouped in tens: reports and forms at 10 and 11, dashboards at 20.
    /// </summary>
    public enum enumLANTAVIAMenuItemType
    {
        LANTAVIA_Normal = 0,
        ClientDataWizardReport = 10,
        ClientDataWizardForm = 11,
        ClientDashboard = 20,
        // A group of web menu items.
        WebGroup = 30,
        // Members the callers use that the list above did not hold.
        Report = 31
    }
}
