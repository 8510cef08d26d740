using LANTAVIA.Enums;
using System.Drawing;

/// <summary>
/// Static helpers that map a menu item type to its security function type and its menu text colour.
/// </summary>
public class clsMenuItemCommon
{
    /// <summary>
    /// Only the three client-managed item kinds map to ClientManagedFunction; LANTAVIA_Normal and
    /// any other value, including an undefined cast integer, fall back to MenuFunction.
    /// </summary>
    public static enumFunctionType MapSecurityFunctionType(enumLANTAVIAMenuItemType eMenuItemType)
    {
        // Covers every value not matched below, so the result is never left unset.
        enumFunctionType eRetVal = enumFunctionType.MenuFunction; //default value

        switch (eMenuItemType)
        {
            case enumLANTAVIAMenuItemType.LANTAVIA_Normal:
                eRetVal = enumFunctionType.MenuFunction;
                break;
            case enumLANTAVIAMenuItemType.ClientDataWizardReport:
                eRetVal = enumFunctionType.ClientManagedFunction;
                break;
            case enumLANTAVIAMenuItemType.ClientDataWizardForm:
                eRetVal = enumFunctionType.ClientManagedFunction;
                break;
            case enumLANTAVIAMenuItemType.ClientDashboard:
                eRetVal = enumFunctionType.ClientManagedFunction;
                break;
            default:
                eRetVal = enumFunctionType.MenuFunction;
                break;
        }
        return eRetVal;
    }

    /// <summary>
    /// Returns black unless a case below overrides it. For LANTAVIA_Normal, AnyItemsOpened changes
    /// black to blue; each client kind has its own pair of colours.
    /// </summary>
    public static Color GetMenuItemForeColor(enumLANTAVIAMenuItemType eMenuItemType, bool AnyItemsOpened)
    {
        // Stays black for LANTAVIA_Normal with nothing opened and for any type without a case,
        // because the switch has no default branch.
        Color cRetVal = Color.Black;

        switch (eMenuItemType)
        {
            case enumLANTAVIAMenuItemType.LANTAVIA_Normal:
                {
                    // Only the opened state gets a highlight here; a closed normal item keeps the
                    // black default.
                    if (AnyItemsOpened == true)
                    {
                        cRetVal = Color.Blue;
                    }
                    break;
                }
            case enumLANTAVIAMenuItemType.ClientDataWizardReport:
                {
                    if (AnyItemsOpened == true)
                    {
                        cRetVal = Color.Green;
                    }
                    else
                    {
                        cRetVal = Color.DarkGreen;
                    }
                    break;
                }
            case enumLANTAVIAMenuItemType.ClientDataWizardForm:
                {
                    if (AnyItemsOpened == true)
                    {
                        cRetVal = Color.Olive;
                    }
                    else
                    {
                        cRetVal = Color.DarkOliveGreen;
                    }
                    break;
                }
            case enumLANTAVIAMenuItemType.ClientDashboard:
                {
                    // Both branches give the same colour, so for this kind AnyItemsOpened does not
                    // affect the result.
                    if (AnyItemsOpened == true)
                    {
                        cRetVal = Color.SlateBlue;
                    }
                    else
                    {
                        cRetVal = Color.SlateBlue;
                    }
                    break;
                }
        }
        return cRetVal;
    }
}
