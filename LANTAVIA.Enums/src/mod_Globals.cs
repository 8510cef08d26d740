/*
 * Packs a parameter's name and code into event arguments.
 */
using System;

public static class mod_Globals
{
    public class ParamEventArgs : EventArgs
    {
        public string ParamName;
        public string ParamCode;

        /// <summary>
        /// Assigns both strings without checking them, so either field may hold null.
        /// </summary>
        public ParamEventArgs(string sParamName, string sParamCode)
        {
            ParamName = sParamName;
            ParamCode = sParamCode;
        }
    }
}
