/*
 * Holds a flat set of public settings fields with no behavior; callers create an instance and then
 * set or read the fields directly.
 */
using System;

namespace BRIDATOR.SecurityConfiguration
{
    public class ConfigurationOptions
    {
        public ConfigurationOptions()
        {
        }
        public string StartUpURL = String.Empty;
        public string AltURL = String.Empty;
        public bool AllowVirtualMachines;
        public bool AllowNonAdmin;
        public bool AllowCrashRecovery;
        public bool ExitIfApplicationNotPaused;
        public bool ExitIfBlacklistNotPaused;
        public bool SecurityEnabled;
        public bool ScriptActivated;
        public bool ClearCacheBefore;
        public bool ClearCacheAfter;
        /// <summary>
        /// Unlike the other flags, which start false, this one and ExitCtrlAltDel start true.
        /// </summary>
        public bool AllowTaskSwitching = true;
        public bool ExitCtrlAltDel = true;
        public string WhiteList = String.Empty;
        public string BlackList = String.Empty;
        public string ExitList = String.Empty;
        public int SecurityInterval;
        public int SecurityLevel;
        /// <summary>
        /// Unlike the string lists, this starts null rather than empty, so readers must check for
        /// null.
        /// </summary>
        public string[] DomainWhitelist;
        public bool IsAdministrator;
        public bool EnableRefresh;
    }
}
