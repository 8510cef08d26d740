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
        Function_Button = Function, WEBMENU = WebMenuFunction,
        ClientMenu = ClientManagedFunction,
        // Names the security screens list functions by: the menu functions that rows hold.
        ConfigAccess = MenuFunction, ICSMENU = MenuFunction, NotHidden = MenuFunction,
        // Compared only in clsFunction; their numbers are this file's own. WebAll asks for every
        // web function: the web menu functions and the web security flags.
        FunctionGroup = 3, WebAll = 22
    }
}
