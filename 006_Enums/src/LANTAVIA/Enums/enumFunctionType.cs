namespace LANTAVIA.Enums
{
    /// <summary>
    /// The values are spaced out: 0, 2, 10, 20 and 21.
    /// </summary>
    public enum enumFunctionType
    {
        Unknown = 0,
        MenuFunction = 2,
        ClientManagedFunction = 10,
        WebMenuFunction = 20,   // Not used in database
        WebSecurityFunction = 21,
        // A plain function (not a menu item); 1 is the gap between Unknown and MenuFunction.
        Function = 1,
        // Names the callers use for the members above.
        Menu = MenuFunction, Function_ = Function,
        // Names the callers use for the members above.
        Function_Button = Function, WEBMENU = WebMenuFunction, WebAll = WebSecurityFunction,
        ClientMenu = ClientManagedFunction,
        // Further function types the security screens list; their numbers are this file's own.
        FunctionGroup = 3, ConfigAccess = 4, ICSMENU = 5, NotHidden = 6
    }
}
