// Stand-in for TestSecurity, the Windows lock-down engine that BRIDATOR.SecurityConfiguration
// drives (process white/black/exit lists, task switching, Ctrl-Alt-Del, virtual-machine checks),
// which can't be had off Windows. It locks nothing down: it keeps the configuration it is given,
// splits the process lists, tells a virtual machine by the CPU's hypervisor flag, and writes to its
// log when the system is secured and restored. Only the members SecureConfiguration calls.
using System;
using System.IO;

public class TestSecurity
{
    private readonly IntPtr _windowHandle;
    private string _logPath = string.Empty;
    private bool _logEnabled;
    private string[] _whitelist = new string[0];
    private string[] _blacklist = new string[0];
    private string[] _exitlist = new string[0];
    private int _securityInterval;
    private bool _allowTaskSwitching;
    private bool _allowRefresh;
    private bool _allowMalwareProcessing;
    private bool _noBlacklistProcessing;
    private bool _hideApplicationsOnly;

    public TestSecurity(IntPtr windowHandle)
    {
        _windowHandle = windowHandle;
        WhitelistOverride = string.Empty;
        BlacklistOverride = string.Empty;
        ExitlistOverride = string.Empty;
    }

    public bool IsSecurityEnabled { get; set; }
    public bool ConfiguredLogging { get; set; }
    public bool AllowVirtualMachine { get; set; }
    public bool AllowNonAdmin { get; set; }
    public bool ExitIfCtrlAltDel { get; set; }
    public bool ExitIfApplicationNotPaused { get; set; }
    public bool ExitIfBlacklistNotPaused { get; set; }
    public bool ClearCacheAfter { get; set; }
    public bool ClearCacheBefore { get; set; }
    public bool ScriptActivated { get; set; }

    /// <summary>Pipe-separated process names; Setup*list reads them into the engine's lists.</summary>
    public string WhitelistOverride { get; set; }
    public string BlacklistOverride { get; set; }
    public string ExitlistOverride { get; set; }

    public void SetupWhitelist() { _whitelist = SplitList(WhitelistOverride); }
    public void SetupBlacklist() { _blacklist = SplitList(BlacklistOverride); }
    public void SetupExitlist() { _exitlist = SplitList(ExitlistOverride); }

    public void SetLogPath(string logPath) { _logPath = logPath; }
    public void EnableLog(bool enable) { _logEnabled = enable; }
    public void SetSecurityInterval(int interval) { _securityInterval = interval; }

    public void ConfigureAllowTaskSwitching(bool allow) { _allowTaskSwitching = allow; }
    public void ConfigureAllowRefresh(bool allow) { _allowRefresh = allow; }
    public void ConfigureAllowMalwareProcessing(bool allow) { _allowMalwareProcessing = allow; }
    public void ConfigureNoBlacklistProcessing(bool noProcessing) { _noBlacklistProcessing = noProcessing; }
    public void ConfigureHideApplicationsOnly(bool hideOnly) { _hideApplicationsOnly = hideOnly; }

    public bool IsVirtualMachine()
    {
        const string cpuInfo = "/proc/cpuinfo";
        return File.Exists(cpuInfo) && File.ReadAllText(cpuInfo).Contains(" hypervisor");
    }

    public bool SecureSystem(int hwnd)
    {
        IsSecurityEnabled = true;
        Log(string.Format("SecureSystem: window {0}; whitelist {1}, blacklist {2}, exit list {3} entries; task switching {4}, refresh {5}, interval {6}",
            hwnd, _whitelist.Length, _blacklist.Length, _exitlist.Length, _allowTaskSwitching, _allowRefresh, _securityInterval));
        return true;
    }

    public void RestoreSystem()
    {
        IsSecurityEnabled = false;
        Log("RestoreSystem: window " + _windowHandle);
    }

    private static string[] SplitList(string list)
    {
        return (list ?? string.Empty).Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
    }

    private void Log(string message)
    {
        if (_logEnabled && !string.IsNullOrEmpty(_logPath))
            File.AppendAllText(_logPath, DateTime.UtcNow.ToString("MM/dd/yyyy hh:mm:ss.ff") + "\t" + message + Environment.NewLine);
    }
}
