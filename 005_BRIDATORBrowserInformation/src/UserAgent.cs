/*
 * Builds a description of the client behind the current ASP.NET request. The constructor copies
 * the server variables and browser capabilities, parses the raw agent string with regular
 * expressions, and maps browser and platform names to power-of-two bit values and short codes.
 * When a connection string is given, it also reads OS release data from SQL Server. Secure-browser
 * detection pulls a version, an identifier and a configuration ID from the agent string, and
 * IsSecureBrowserOSSupported checks the detected OS release sequence against a per-program range
 * stored in the database. The client IP is found by walking forwarding headers and skipping
 * private or reserved ranges, and the static geo methods look it up in a local MaxMind database
 * through a shared instance.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Text.RegularExpressions;
using System.Web;
using System.Net;
using MaxMind.Db;
using MaxMind.GeoIP2;
using MaxMind.GeoIP2.Model;
using MaxMind.GeoIP2.Responses;

namespace BRIDATOR.BrowserInformation
{
    using System;

    /// <summary>
    /// Device class derived from the browser capabilities; PC is the default for non-mobile
    /// requests and for mobile models other than phone or tablet.
    /// </summary>
    public enum DeviceType : short
    {
        Phone = 1,
        Tablet = 2,
        PC = 3
    }

    /// <summary>
    /// Every field is filled once by the constructor and only read afterwards; an instance built
    /// without an HTTP context keeps only defaults, which the string properties turn into empty
    /// strings.
    /// </summary>
    public class UserAgent
    {
        #region Constructors and Fields

        /// <summary>
        /// Initialize an instance of UserAgent.
        /// </summary>
        public UserAgent() : this(String.Empty) { }

        /// <summary>
        /// Initialize an instance of UserAgent and set the user management database instance.
        /// </summary>
        /// <param name="masterConnection"></param>
        public UserAgent(string masterConnection)
        {
            // Starts with an empty collection so the lookups in GetIPAddress and BrowserLanguage
            // return null instead of failing when there is no HTTP context.
            _ServerVariables = new NameValueCollection();
            // Kept for IsSecureBrowserOSSupported, which returns false when this is null or empty;
            // the parameterless constructor passes an empty string.
            _MasterConnection = masterConnection;

            // Outside a request nothing below runs, so the numeric fields stay 0, DeviceType stays
            // PC and the string properties return empty strings.
            if (HttpContext.Current != null)
            {
                HttpRequest request = HttpContext.Current.Request;
                if (request != null) 
                {
                    if (request.ServerVariables != null)
                    {
                        _ServerVariables = new NameValueCollection();
                        // Copies every key and value into this instance's own collection, so later
                        // header lookups read the copy rather than the live request.
                        foreach (string serverVariable in request.ServerVariables.AllKeys)
                        {
                            _ServerVariables[serverVariable] = request.ServerVariables[serverVariable];
                        }
                    }

                    if (request.Browser != null)
                    {
                        HttpBrowserCapabilities browserCaps = request.Browser;

                        // Underscores become dots so the version patterns in SetOSInformation see,
                        // for example, "Mac OS X 10_15" as "mac os x 10.15".
                        _Platform = browserCaps.Platform.Replace("_", ".");
                        _Browser = browserCaps.Browser;
                        _BrowserVersion = browserCaps.Version;
                        // Major and minor come from the first two dot-separated parts, e.g. "9.0"
                        // gives 9 and 0; a version without a dot gives -1 for both, and
                        // ResetBrowserVersion may overwrite them further down.
                        _BrowserMajorVersion = this.GetBrowserMajorVersion(_BrowserVersion);
                        _BrowserMinorVersion = this.GetBrowserMinorVersion(_BrowserVersion);
                        // Needs _Browser set just above; the bit value stays 0 when no known
                        // browser name matches.
                        this.SetBrowserBitValue(_Browser);
                        _IsMobileDevice = browserCaps.IsMobileDevice;
                        _MobileDeviceModel = browserCaps.MobileDeviceModel;
                        // Uses the two capability values just read, so it must follow them.
                        _DeviceType = GetDeviceType(_IsMobileDevice, _MobileDeviceModel);
                    }

                    if (request.UserAgent != null)
                    {
                        _AgentString = request.UserAgent;
                        // Works from the Platform set in the capabilities block above; without
                        // that block Platform is an empty string.
                        this.SetPlatformBitValueCode(this.Platform, this.AgentString);
                        // OS release data is loaded only when a connection string was given;
                        // otherwise OSReleaseSeq stays 0 and the OS strings stay empty.
                        if (!String.IsNullOrEmpty(masterConnection))
                        {
                            this.SetOSInformation(this.Platform, this.AgentString, masterConnection);
                        }
                        //In internet explorer 11 the Platform and Brwoser indicate IE7 but the trident version, which is included in the agent string indicates 11
                        if (this._Browser.ContainsExt("internet explorer") && _AgentString.ContainsExt("trident"))
                        {
                            // Runs after the version fields were first set and replaces them when
                            // the Trident version shows a newer engine than the reported one.
                            this.ResetBrowserVersion();
                        }
                        _WebKitVersion = GetWebKitVersion(this.AgentString);
                        // Any of the three tokens marks a secure browser; the three values below
                        // are parsed only in that case and are empty strings otherwise.
                        _IsSecureBrowser = this.AgentString.ContainsExt("SecureBrowser") || this.AgentString.ContainsExt("ITSMobile") || this.AgentString.ContainsExt("ITSChrome");
                        _SecureBrowserVersion = this.IsSecureBrowser ? GetSecureBrowserVersion() : "";
                        _SecureBrowserIdentifier = this.IsSecureBrowser ? GetSecureBrowserIdentifier() : "";
                        _SecureBrowserConfigID = this.IsSecureBrowser ? GetSecureBrowserConfigID() : "";
                    }
                }
            }
        }
        #endregion

        #region Private members

        private const string PLATFORM_SUFFIX_PHONE = "|Phone";
        private const string PLATFORM_SUFFIX_TABLET = "|Phone";

        private string _MasterConnection;
        private string _AgentString;
        private string _Browser;
        private string _BrowserVersion;
        private int _BrowserMajorVersion;
        private int _BrowserMinorVersion;
        /// <summary>
        /// Power-of-two code for the browser family set by SetBrowserBitValue; 0 when no name
        /// matched.
        /// </summary>
        private long _BrowserBitValue;
        private string _Platform;
        /// <summary>
        /// Power-of-two code for the platform set by SetPlatformBitValueCode, paired with the short
        /// code in _PlatformCode.
        /// </summary>
        private long _PlatformBitValue;
        private string _PlatformCode;
        /// <summary>
        /// OS family code set by SetOSInformation and sent to the database lookup together with the
        /// version key.
        /// </summary>
        private long _OSTypeBitValue;
        private String _OSVersionKey = String.Empty;
        /// <summary>
        /// Release order of the detected OS as read from the database; 0 means unknown, and
        /// IsSecureBrowserOSSupported then accepts the OS for any range.
        /// </summary>
        private short _OSReleaseSeq;
        private String _OSCodeName = String.Empty;
        private String _OSDescription = String.Empty;
        private string _WebKitVersion;
        private bool _IsSecureBrowser;
        private string _SecureBrowserVersion;
        private string _SecureBrowserIdentifier;
        private string _SecureBrowserConfigID = String.Empty;
        private bool _IsMobileDevice; 
        private string _MobileDeviceModel;
        private NameValueCollection _ServerVariables;
        private DeviceType _DeviceType = DeviceType.PC;
        /// <summary>
        /// Set only by ResetBrowserVersion when it replaces the reported Internet Explorer version.
        /// </summary>
        private bool _IsCompatabilityMode;

        /// <summary>
        /// Location database file opened afresh on every geo lookup.
        /// </summary>
        private readonly string ipDBLocation = @"C:/Web Sites/API/GeoCity/dbip-location.mmdb";
        private static Mutex _LogFileMutex = new Mutex(false);

        #endregion

        #region Properties
        /// <summary>
        /// The string properties return empty strings in place of null so callers need no null
        /// checks; the OS string properties rely on their field initialisers for this instead.
        /// </summary>
        public string AgentString
        {
            get { return _AgentString ?? String.Empty; }
        }

        public string Browser
        {
            get { return _Browser ?? String.Empty; }
        }

        public string BrowserVersion
        {
            get { return _BrowserVersion ?? String.Empty; }
        }

        public int BrowserMajorVersion
        {
            get { return _BrowserMajorVersion; }
        }

        public int BrowserMinorVersion
        {
            get { return _BrowserMinorVersion; }
        }

        public long BrowserBitValue
        {
            get { return _BrowserBitValue; }
        }

        public string Platform
        {
            get { return _Platform ?? String.Empty; }
        }

        public long PlatformBitValue
        {
            get { return _PlatformBitValue; }
        }

        public string PlatformCode
        {
            get { return _PlatformCode ?? String.Empty; }
        }

        public long OSTypeBitValue
        {
            get { return _OSTypeBitValue; }
        }

        public String OSVersionKey
        {
            get { return _OSVersionKey; }
        }

        public String OSCodeName
        {
            get { return _OSCodeName; }
        }

        public short OSReleaseSeq
        {
            get { return _OSReleaseSeq; }
        }

        public String OSDescription
        {
            get { return _OSDescription; }
        }

        public string WebKitVersion
        {
            get { return _WebKitVersion ?? String.Empty; }
        }

        public bool IsSecureBrowser
        {
            get { return _IsSecureBrowser; }
        }

        public string SecureBrowserVersion
        {
            get { return _SecureBrowserVersion ?? String.Empty; }
        }

        public string SecureBrowserIdentifier
        {
            get { return _SecureBrowserIdentifier ?? String.Empty; }
        }

        public string SecureBrowserConfigID
        {
            get { return _SecureBrowserConfigID ?? String.Empty; }
        }

        public bool IsMobileDevice
        {
            get { return _IsMobileDevice; }
        }

        public string IPAddress
        {
            // Recomputed from the copied server variables on every read.
            get { return GetIPAddress(); }
        }

        public string CountryCode
        {
            // Each read resolves the IP again and opens the location database; an empty string
            // comes back when the lookup fails.
            get { return GetIPCountry(IPAddress); }
        }

        public string BrowserLanguage
        {
            get
            {
                // Raw Accept-Language value; null when the request had no such header or there was
                // no HTTP context.
                return _ServerVariables["HTTP_ACCEPT_LANGUAGE"];
            }
        }

        public DeviceType DeviceType
        {
            get { return _DeviceType; }
        }

        public bool IsCompatabilityMode
        {
            get { return _IsCompatabilityMode; }
        }

        /// <summary>
        ///     Get a singleton instance of the <see cref="UserAgent" /> class.
        /// </summary>
        internal static UserAgent Instance { get { return _instance; } }
        #endregion

        /// <summary>
        /// Built with no connection string, so it never queries SQL Server; the static geo helpers
        /// use it only to reach GetIPGeoLocationInfo, which reads no request state.
        /// </summary>
        private static UserAgent _instance = new UserAgent();

        /// <summary>
        /// Checks whether the detected OS release falls inside the range stored for a
        /// secure-browser version, identifier and program. versionToCheck defaults to the detected
        /// secure browser version, and the identifier always comes from the agent string. Example:
        /// with min 3, max 0 and release 5 the result is true; with release 2 it is false.
        /// </summary>
        public bool IsSecureBrowserOSSupported(Int64 programID, string versionToCheck = "")
        {
            // Without a connection string no range can be read, so the answer is false rather than
            // a guess.
            if (string.IsNullOrEmpty(_MasterConnection))
            {
                return false;
            }

            if (string.IsNullOrEmpty(versionToCheck))
            {
                versionToCheck = this.SecureBrowserVersion;
            }

            using (SqlConnection sqlConn = new SqlConnection(_MasterConnection))
            {
                using (SqlCommand sqlCmd = new SqlCommand())
                {
                    sqlCmd.CommandType = CommandType.Text;
                    sqlCmd.Connection = sqlConn;
                    // Each VarChar size equals the length of its value, so the parameter carries
                    // exactly the detected text.
                    SqlParameter sqlVersionParam = new SqlParameter() { ParameterName = "@Version", SqlDbType = SqlDbType.VarChar, Size = versionToCheck.Length, Direction = ParameterDirection.Input, Value = versionToCheck };
                    SqlParameter sqlAgentIdentifierParam = new SqlParameter() { ParameterName = "@AgentIdentifier", SqlDbType = SqlDbType.VarChar, Size = this.SecureBrowserIdentifier.Length, Direction = ParameterDirection.Input, Value = this.SecureBrowserIdentifier };
                    SqlParameter sqlProgramIDParam = new SqlParameter() { ParameterName = "@ProgramID", SqlDbType = SqlDbType.BigInt, Size = 8, Direction = ParameterDirection.Input, Value = programID };
                    sqlCmd.CommandText = @"select MinOSReleaseSeq, MaxOSReleaseSeq 
                                            from dbo.SBrowsers s with(nolock)
                                            join dbo.SBrowserTypes st with(nolock) on s.SbrowserTypeID = st.SbrowserTypeID
                                            where [Version] = @Version and st.AgentIdentifier = @AgentIdentifier and s.ProgramID = @ProgramID";
                    sqlCmd.Parameters.Add(sqlVersionParam);
                    sqlCmd.Parameters.Add(sqlAgentIdentifierParam);
                    sqlCmd.Parameters.Add(sqlProgramIDParam);

                    sqlConn.Open();
                    short minOSReleaseSeq = 0, maxOSReleaseSeq = 0;
                    using (SqlDataReader dataReader = sqlCmd.ExecuteReader())
                    {
                        // Only the first row is read; no row, or values that do not parse as
                        // short, leave both bounds at 0.
                        if (dataReader.Read())
                        {
                            short.TryParse(dataReader["MinOSReleaseSeq"].ToString(), out minOSReleaseSeq);
                            short.TryParse(dataReader["MaxOSReleaseSeq"].ToString(), out maxOSReleaseSeq);
                        }
                    }
                    // && binds tighter than ||, so this reads as: both bounds 0 (no restriction
                    // stored) or the OS release unknown; either case passes.
                    if (minOSReleaseSeq == 0 && maxOSReleaseSeq == 0 || this.OSReleaseSeq == 0)
                    {
                        return true;
                    }
                    // A lower bound alone means open-ended, so the upper bound becomes
                    // short.MaxValue.
                    if (maxOSReleaseSeq == 0)
                    {
                        maxOSReleaseSeq = short.MaxValue;
                    }
                    return this.OSReleaseSeq >= minOSReleaseSeq && this.OSReleaseSeq <= maxOSReleaseSeq;
                }
            }
        }

        /// <summary>
        /// Returns the dotted version after "AppleWebKit/", which must be followed by whitespace;
        /// "AppleWebKit/537.36 (KHTML" gives "537.36", and an agent without the token gives an
        /// empty string.
        /// </summary>
        private string GetWebKitVersion(string agentString)
        {
            Regex webkitRegex = new Regex("AppleWebKit/(\\d+(?:.\\d+)+)\\s(?:\\S*)");
            Match match = webkitRegex.Match(agentString);
            if (match.Success)
            {
                return match.Groups[1].Value;
            }
            return "";
        }

        /// <summary>
        /// Returns the integer before the first dot, e.g. "11.0" gives 11; without a dot the result
        /// is -1. That part must be numeric, since Convert.ToInt32 throws a FormatException
        /// otherwise.
        /// </summary>
        private int GetBrowserMajorVersion(string version)
        {
            int result = -1;

            if (version.IndexOf(".") > -1)
            {
                result = System.Convert.ToInt32(version.Split('.')[0]);
            }

            return result;
        }

        /// <summary>
        /// Returns the integer between the first and second dot, e.g. "9.1.2" gives 1; without a
        /// dot the result is -1.
        /// </summary>
        private int GetBrowserMinorVersion(string version)
        {
            int result = -1;

            if (version.IndexOf(".") > -1)
            {
                result = System.Convert.ToInt32(version.Split('.')[1]);
            }

            return result;
        }


        /// <summary>
        /// The first alternative is a zero-width lookahead that captures the version and the word
        /// after it from "SecureBrowser/&lt;version&gt; &lt;word&gt;". The second captures
        /// "ITSChrome/&lt;version&gt;" or "ITSMobile/&lt;version&gt;". For "SecureBrowser/9.1 Foo"
        /// the id group is "9.1".
        /// </summary>
        private string GetSecureBrowserVersion()
        {
            Regex secureBrowserVersionRegex = new Regex("(?=SecureBrowser/(?<id>\\d+(?:.\\d+)+)\\s(?<sbid>\\w*))|(?<sbid>ITSChrome|ITSMobile)/(?<id>\\d+(?:.\\d+)+)");
            Match match = secureBrowserVersionRegex.Match(this.AgentString);
            if (match.Success)
            {
                return match.Groups["id"].Value;
            }
            return "";
        }

        /// <summary>
        /// Same pattern as GetSecureBrowserVersion but returns the sbid group: "Foo" for
        /// "SecureBrowser/9.1 Foo" and "ITSMobile" for "ITSMobile/4.0". IsSecureBrowserOSSupported
        /// matches this value against AgentIdentifier.
        /// </summary>
        private string GetSecureBrowserIdentifier()
        {
            Regex secureBrowserVersionRegex = new Regex("(?=SecureBrowser/(?<id>\\d+(?:.\\d+)+)\\s(?<sbid>\\w*))|(?<sbid>ITSChrome|ITSMobile)/(?<id>\\d+(?:.\\d+)+)");
            Match match = secureBrowserVersionRegex.Match(this.AgentString);
            if (match.Success)
            {
                return match.Groups["sbid"].Value;
            }
            return "";
        }

        /// <summary>
        /// Reads the digits after a slash that follows the identifier: "SecureBrowser/9.1 Foo/3"
        /// gives "3". When that part is absent, or for the ITSChrome and ITSMobile forms, which
        /// lack the "SecureBrowser/" token, the result is an empty string.
        /// </summary>
        private string GetSecureBrowserConfigID()
        {
            Regex secureBrowserConfigIDRegex = new Regex(@"SecureBrowser/\d+(.\d+)*\s(?<id>\w*)(/*(?<configid>(\d+(.\d+)*))*)");
            Match match = secureBrowserConfigIDRegex.Match(this.AgentString);
            if (match.Success)
            {
                return match.Groups["configid"].Value;
            }
            return "";
        }

        /// <summary>
        /// This method will set the platform that is being used to view the site
        /// </summary>
        /// <param name="platformName">The naming Convention of the platform to be set</param>
        /// <param name="rawAgent">The raw user agent string</param>
        private void SetPlatformBitValueCode(string platformName, string rawAgent)
        {
            // The Windows branch is taken when the name sorts at or after "windows" in
            // case-insensitive ordinal order. "WinNT" and "Windows NT" do, while "Linux", "Mac OS
            // X" and "Android" sort before it and go to the else branch.
            if (String.Compare(platformName, "windows", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // Changes only the local name, so the generic names "WinNT" and "Windows NT"
                // become Windows 7 or Windows 8 when the raw agent carries NT 6.1 or 6.2.
                if (platformName == "WinNT" && rawAgent.ContainsExt("Windows NT 6.1"))
                {
                    platformName = "windows 7";
                }

                if (platformName == "Windows NT" && rawAgent.ContainsExt("Windows NT 6.2"))
                {
                    platformName = "windows 8";
                }

                // Reads the Platform property, not the local platformName, so the rewrites above
                // do not affect this test.
                if (this.Platform.ContainsExt("windows 10"))
                {
                    _PlatformBitValue = 65536;
                    _PlatformCode = "Win10";
                }
                else if (platformName.ContainsExt("windows 8") || platformName.ContainsExt("windows 8.1"))
                {
                    _PlatformBitValue = 4096;
                    _PlatformCode = "Win8";
                }
                else if (platformName.ContainsExt("windows 7"))
                {
                    _PlatformBitValue = 1024;
                    _PlatformCode = "Win7";
                }
                else if (platformName.ContainsExt("windows vista"))
                {
                    _PlatformBitValue = 64;
                    _PlatformCode = "WVi";
                }
                else if (platformName.ContainsExt("windows xp"))
                {
                    _PlatformBitValue = 16;
                    _PlatformCode = "WXP";
                }
                else if (platformName.ContainsExt("windows 98"))
                {
                    _PlatformBitValue = 2;
                    _PlatformCode = "W98";
                }
                else if (platformName.ContainsExt("windows 95"))
                {
                    _PlatformBitValue = 1;
                    _PlatformCode = "W95";
                }
                else if (platformName.ContainsExt("windows nt"))
                {
                    _PlatformBitValue = 4;
                    _PlatformCode = "WNT";
                }
                else if (platformName.ContainsExt("windows 2000"))
                {
                    _PlatformBitValue = 8;
                    _PlatformCode = "W2K";
                }
                else if (platformName.ContainsExt("windows server 2003"))
                {
                    _PlatformBitValue = 32;
                    _PlatformCode = "W03";
                }
                else if (platformName.ContainsExt("windows server 2008"))
                {
                    _PlatformBitValue = 2048;
                    _PlatformCode = "WS08";
                }
            }
            else
            {
                // A name matching none of these leaves the bit value 0 and the code null, which
                // PlatformCode returns as an empty string.
                if (platformName.ContainsExt("mac os x"))
                {
                    _PlatformBitValue = 256;
                    _PlatformCode = "OS-X";
                }
                else if (platformName.ContainsExt("mac os 9"))
                {
                    _PlatformBitValue = 128;
                    _PlatformCode = "OS-9";
                }
                else if (platformName.ContainsExt("linux"))
                {
                    _PlatformBitValue = 512;
                    _PlatformCode = "LNX";
                }
                else if (platformName.ContainsExt("chrome os"))
                {
                    _PlatformBitValue = 8192;
                    _PlatformCode = "CrOS";
                }
                else if (platformName.ContainsExt("iphone os") || platformName.ContainsExt("ios"))
                {
                    _PlatformBitValue = 16384;
                    _PlatformCode = "iOS";
                }
                else if (platformName.ContainsExt("android"))
                {
                    _PlatformBitValue = 32768;
                    _PlatformCode = "AND";
                }

            }
                
        }

        /// <summary>
        /// This method will set the browser being used
        /// </summary>
        /// <param name="browserName">The naming convention of the browser to be set</param>
        private void SetBrowserBitValue(string browserName)
        {
            // Every value set here is a distinct power of two, and the first matching name
            // decides.
            if (browserName.IndexOf("internet explorer", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                _BrowserBitValue = 1;
            }
            else if (browserName.ContainsExt("safari"))
            {
                _BrowserBitValue = 4;
            }
            else if (browserName.ContainsExt("firefox"))
            {
                _BrowserBitValue = 8;
            }
            else if (browserName.ContainsExt("mozilla"))
            {
                _BrowserBitValue = 16;
            }
            else if (browserName.ContainsExt("netscape"))
            {
                _BrowserBitValue = 32;
            }
            else if (browserName.ContainsExt("secure browser for chromebook") || browserName.ContainsExt("itschrome"))
            {
                _BrowserBitValue = 1024;
            }
            else if (browserName.ContainsExt("chrome"))
            {
                _BrowserBitValue = 128;
            }
            else if (browserName.ContainsExt("wincsecb") || browserName.ContainsExt("winvsecb") || browserName.ContainsExt("winhvsecb"))
            {
                _BrowserBitValue = 256;
            }
            else if (browserName.ContainsExt("macosxsb"))
            {
                _BrowserBitValue = 64;
            }
            else if (browserName.ContainsExt("secure browser for ipad") || browserName.ContainsExt("itsmobile"))
            {
                _BrowserBitValue = 512;
            }
            else if (browserName.ContainsExt("edge"))
            {
                _BrowserBitValue = 65536;
            }
            else if (browserName.ContainsExt("opera"))
            {
                _BrowserBitValue = 4096;
            }

            return;
        }

		/// <summary>
		/// Returns the ISO country code, or an empty string when the lookup fails.
		/// </summary>
		private string GetIPCountry(string clientIP)
		{
            GeoInfo geoInfo = this.GetIPGeoLocationInfo(clientIP);
            if (geoInfo.Success)
            {
                return geoInfo.CountryCode;
            }

            return string.Empty;
		}

        /// <summary>
        /// The static helpers go through the shared instance, and each call opens the location
        /// database again.
        /// </summary>
        public static string GetCountryByIP(string clientIP)
        {
            return Instance.GetIPCountry(clientIP);
        }

        /// <summary>
        /// Returns the name of the most specific subdivision the database holds for the address, or
        /// an empty string on failure.
        /// </summary>
        public static string GetRegionByIP(string clientIP)
        {
            GeoInfo geoInfo = Instance.GetIPGeoLocationInfo(clientIP);
            if (geoInfo.Success)
            {
                return geoInfo.RegionName;
            }

            return string.Empty;
        }

        public static string GetCityByIP(string clientIP)
        {
            GeoInfo geoInfo = Instance.GetIPGeoLocationInfo(clientIP);
            if (geoInfo.Success)
            {
                return geoInfo.City;
            }

            return string.Empty;
        }

        public static string GetPostalCodeByIP(string clientIP)
        {
            GeoInfo geoInfo = Instance.GetIPGeoLocationInfo(clientIP);
            if (geoInfo.Success)
            {
                return geoInfo.Zipcode;
            }

            return string.Empty;
        }

        /// <summary>
        /// This method will get the browser's current IP Address
        /// </summary>
        /// <returns>The IP Address</returns>
        private string GetIPAddress()
        {
            // Headers are tried in a fixed order and the first address that passes CheckIPAddress
            // wins; REMOTE_ADDR is the fallback.
            if (CheckIPAddress(_ServerVariables["HTTP_CLIENT_IP"]))
            {
                return _ServerVariables["HTTP_CLIENT_IP"];
            }

            String serverVariablesForwardFor = _ServerVariables["HTTP_X_FORWARDED_FOR"];
            if (!String.IsNullOrEmpty(serverVariablesForwardFor))
            {
                foreach (String ip in serverVariablesForwardFor.Split(','))
                {
                    if (CheckIPAddress(ip.Trim()))
                    {
                        return ip.Trim();
                    }
                }
            }

            if (CheckIPAddress(_ServerVariables["HTTP_X_FORWARDED"]))
            {
                return _ServerVariables["HTTP_X_FORWARDED"];
            }

            if (CheckIPAddress(_ServerVariables["HTTP_X_CLUSTER_CLIENT_IP"]))
            {
                return _ServerVariables["HTTP_X_CLUSTER_CLIENT_IP"];
            }

            if (CheckIPAddress(_ServerVariables["HTTP_FORWARDED_FOR"]))
            {
                return _ServerVariables["HTTP_FORWARDED_FOR"];
            }

            if (CheckIPAddress(_ServerVariables["HTTP_FORWARDED"]))
            {
                return _ServerVariables["HTTP_FORWARDED"];
            }

            // Returned without CheckIPAddress, so private addresses can come back here; null when
            // the variable is absent or there was no HTTP context.
            return _ServerVariables["REMOTE_ADDR"];

        }

        /// <summary>
        /// Validates that the IP address is a valid address (valid address is public).
        /// </summary>
        /// <param name="clientIP"></param>
        /// <returns></returns>
        private Boolean CheckIPAddress(string clientIP)
        {
            IPAddress ip;
            long LongIP = IP2Long(clientIP);
            if (String.IsNullOrEmpty(clientIP) || !System.Net.IPAddress.TryParse(clientIP, out ip) || LongIP == 0)
            {
                return false;
            }

            // Check for valid IP's that are private.
            string[][] privateIPs = new string[][] 
                { 
                    new string[]{ "0.0.0.0", "0.255.255.255" },
                    new string[]{ "10.0.0.0", "10.255.255.255" },
                    new string[]{ "127.0.0.0", "127.255.255.255" },
                    new string[]{ "169.254.0.0", "169.254.255.255" },
                    new string[]{ "172.16.0.0", "172.31.255.255" },
                    new string[]{ "192.0.2.0", "192.0.2.255" },
                    new string[]{ "192.168.0.0", "192.168.255.255" },
                    new string[]{ "255.255.255.0", "255.255.255.255" }
                };

            foreach (string[] range in privateIPs)
            {
                long min = IP2Long(range[0]);
                long max = IP2Long(range[1]);

                if (LongIP >= min && LongIP <= max)
                {
                    return false;
                }
            }

            return true;

        }

        /// <summary>
        /// This converts the IP Address to a Long value
        /// (The Same code in php) return $ip[0]%256*pow(256,3) + $ip[1]%256*pow(256,2) + $ip[2]%256*256 + $ip[3]%256;
        /// </summary>
        /// <param name="ip"></param>
        /// <returns></returns>
        public static long IP2Long(String ip)
        {
            String[] iParts;
            double ret = 0;
            // A part that fails int.Parse ends the loop and the sum built so far is returned; null
            // or empty input gives 0.
            try
            {
                if (!String.IsNullOrEmpty(ip))
                {
                    iParts = ip.Split('.');
                    for (int i = iParts.Length - 1; i >= 0; i--)
                    {
                        ret += int.Parse(iParts[i]) % 256 * Math.Pow(256, 3 - i);
                    }

                }

            }
            catch (Exception)
            {
            }
            return (long)ret;
        }

        public static String GetRequestDomain(String ipAddress)
        {
            Dictionary<int, String> domainList = new Dictionary<int, string>() 
            { 
                {10, "web-1.example"  },
                {20, "web-2.example"  },
                {30, "web-3.example"  },
                {90, "web-9.example"  },
                {100, "web-10.example"  }  
            };
            String[] ipParts = ipAddress.Split('.');
            if (ipParts.Length < 4)
            {
                return String.Empty;
            }
            int ipValue = 0;
            int.TryParse(ipParts[3], out ipValue);
            int domainKey = ipValue / 10 * 10;
            String domain;
            if (domainList.TryGetValue(domainKey, out domain))
            {
                return domain;
            }
            return String.Empty;
        }

        /// <summary>
        /// Only the exact lowercase models "tablet" and "phone" change the result; a mobile device
        /// with any other model still gets PC.
        /// </summary>
        private static DeviceType GetDeviceType(bool isMobileDevice, string mobileDeviceModel)
        {
            DeviceType deviceType = DeviceType.PC;
            if (isMobileDevice)
            {
                if (mobileDeviceModel == "tablet")
                {
                    deviceType = DeviceType.Tablet;
                }
                else if (mobileDeviceModel == "phone")
                {
                    deviceType = DeviceType.Phone;
                }
            }
            return deviceType;
        }

        /// <summary>
        /// Determines the OS type and version key and loads the release information from the database
        /// </summary>
        /// <param name="platformName">The platform reported by the browser</param>
        /// <param name="userAgent">The raw user agent string</param>
        /// <param name="masterConnection">The database connection string</param>
        private void SetOSInformation(string platformName, string userAgent, string masterConnection)
        {
            string versionKey = String.Empty;
            Match match = null;
            // Lowered so the lowercase patterns below match; the Windows branch reads the version
            // from the raw agent instead, which keeps its "Windows NT" casing.
            platformName = platformName.ToLower();

            // Windows Phone and mobile names are kept out of this branch; a name containing
            // "mobile" but not "windows phone" matches no branch and keeps type 0.
            if (!platformName.ContainsExt("windows phone") && !platformName.ContainsExt("mobile") && platformName.ContainsExt("windows"))
            {
                _OSTypeBitValue = 1;
                // An agent containing "Windows NT 10.0; Win64" gives version key "10.0".
                Regex windowsRegex = new Regex("Windows NT (?<VersionKey>\\d+.\\d+)");
                match = windowsRegex.Match(userAgent);
                if (match.Success)
                {
                    versionKey = match.Groups["VersionKey"].Value;
                }
                else if (String.Compare(platformName, "windows 95", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    versionKey = "95";
                }
                else if (String.Compare(platformName, "windows 98", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    versionKey = "98";
                }
                else if (String.Compare(platformName, "windows nt", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    versionKey = "NT";
                }
            }
            else if (platformName.ContainsExt("mac os 9"))
            {
                // Mac OS 9, Chrome OS and Linux get only a type and no version key, so no database
                // lookup follows for them.
                _OSTypeBitValue = 2;
            }
            else if (platformName.ContainsExt("mac os x"))
            {
                _OSTypeBitValue = 4;
                // Platform "mac os x 10.15" gives "10.15"; the constructor already turned
                // underscores into dots.
                Regex macRegex = new Regex("mac os x (?<VersionKey>\\d+(?:.|_)\\d+)");
                match = macRegex.Match(platformName);
                if (match.Success)
                {
                    versionKey = match.Groups["VersionKey"].Value;
                }
            }
            else if (platformName.ContainsExt("ios") || platformName.ContainsExt("iphone os"))
            {
                _OSTypeBitValue = 32;
                Regex iosRegex = new Regex("(ios|iphone os) (?<VersionKey>\\d+(.|_)\\d+)");
                match = iosRegex.Match(platformName);
                if (match.Success)
                {
                    versionKey = match.Groups["VersionKey"].Value;
                }
            }
            else if (platformName.ContainsExt("android"))
            {
                _OSTypeBitValue = 64;
                Regex androidRegex = new Regex("android (?<VersionKey>\\d+(?:.|_)\\d+)");
                match = androidRegex.Match(platformName);
                if (match.Success)
                {
                    versionKey = match.Groups["VersionKey"].Value;
                }
            }
            else if (platformName.ContainsExt("chrome os"))
            {
                _OSTypeBitValue = 16;
            }
            else if (platformName.ContainsExt("linux"))
            {
                _OSTypeBitValue = 8;
            }
            else if (platformName.ContainsExt("windows phone"))
            {
                _OSTypeBitValue = 128;
                Regex windowsPhoneRegex = new Regex("(windows phone|windows phone os) (?<VersionKey>\\d+(?:.|_)\\d+)");
                match = windowsPhoneRegex.Match(platformName);
                if (match.Success)
                {
                    versionKey = match.Groups["VersionKey"].Value;
                }
            }

            // The database is queried only when a version key was found; the key is stored even if
            // the lookup below fails.
            if (!String.IsNullOrEmpty(versionKey))
            {
                _OSVersionKey = versionKey;
                // Any failure while connecting or reading is swallowed, leaving OSReleaseSeq at 0,
                // which IsSecureBrowserOSSupported treats as an unknown OS.
                try
                {
                    using (SqlConnection sqlConn = new SqlConnection(masterConnection))
                    {
                        using (SqlCommand sqlCmd = new SqlCommand())
                        {
                            sqlCmd.CommandType = CommandType.StoredProcedure;
                            sqlCmd.Connection = sqlConn;
                            SqlParameter sqlOSTypeBitValueParam = new SqlParameter() { ParameterName = "@OSTypeBitValue", SqlDbType = SqlDbType.BigInt, Size = 8, Direction = ParameterDirection.Input, Value = _OSTypeBitValue };
                            SqlParameter sqlVersionKeyParam = new SqlParameter() { ParameterName = "@VersionKey", SqlDbType = SqlDbType.VarChar, Size = versionKey.Length, Direction = ParameterDirection.Input, Value = versionKey };
                            sqlCmd.CommandText = "dbo.pw2_SystemCheck_GetOSVersion";
                            sqlCmd.Parameters.Add(sqlOSTypeBitValueParam);
                            sqlCmd.Parameters.Add(sqlVersionKeyParam);

                            sqlConn.Open();
                            using (SqlDataReader dataReader = sqlCmd.ExecuteReader())
                            {
                                // Only the first row is used; with no row the release fields keep
                                // their defaults.
                                if (dataReader.Read())
                                {
                                    _OSReleaseSeq = System.Convert.ToInt16(dataReader["ReleaseSeq"]);
                                    _OSCodeName = dataReader["CodeName"].ToString();
                                    _OSDescription = dataReader["Description"].ToString();
                                }
                                dataReader.Close();
                            }
                        }
                        sqlConn.Close();
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Corrects the reported Internet Explorer version using the Trident version in the agent string
        /// </summary>
        private void ResetBrowserVersion()
        {
            Regex tridentRegex = new Regex("Trident/(?<tridentMajor>\\d+).(?<tridentMinor>\\d+)");
            int tridentMajor = System.Convert.ToInt32(tridentRegex.Match(_AgentString).Groups["tridentMajor"].Value);

            // Only the Trident major number decides, and only these four pairs change anything.
            // Example: a reported 7.0 with Trident/7.0 becomes 11.0, major 11 and minor 0, with
            // compatibility mode set. Any other pair leaves the version and the flag untouched.
            if (_BrowserVersion == "7.0" && tridentMajor == 4)
            {
                _BrowserVersion = "8.0";
                _BrowserMajorVersion = this.GetBrowserMajorVersion(_BrowserVersion);
                _BrowserMinorVersion = this.GetBrowserMinorVersion(_BrowserVersion);
                _IsCompatabilityMode = true;
            }
            else if (_BrowserVersion == "7.0" && tridentMajor == 5)
            {
                _BrowserVersion = "9.0";
                _BrowserMajorVersion = this.GetBrowserMajorVersion(_BrowserVersion);
                _BrowserMinorVersion = this.GetBrowserMinorVersion(_BrowserVersion);
                _IsCompatabilityMode = true;
            }
            else if (_BrowserVersion == "8.0" && tridentMajor == 6)
            {
                _BrowserVersion = "10.0";
                _BrowserMajorVersion = this.GetBrowserMajorVersion(_BrowserVersion);
                _BrowserMinorVersion = this.GetBrowserMinorVersion(_BrowserVersion);
                _IsCompatabilityMode = true;
            }
            else if (_BrowserVersion == "7.0" && tridentMajor == 7)
            {
                _BrowserVersion = "11.0";
                _BrowserMajorVersion = this.GetBrowserMajorVersion(_BrowserVersion);
                _BrowserMinorVersion = this.GetBrowserMinorVersion(_BrowserVersion);
                _IsCompatabilityMode = true;
            }
        }

        /// <summary>
        /// Looks up the geographic location of an IP address in the local location database
        /// </summary>
        /// <param name="ip">The IP address</param>
        /// <returns>The location information</returns>
        private GeoInfo GetIPGeoLocationInfo(string ip)
        {
            GeoInfo geoInfo = new GeoInfo();
            try
            {
                // The file is opened memory-mapped on each call and disposed before returning.
                using (DatabaseReader reader = new DatabaseReader(ipDBLocation, FileAccessMode.MemoryMapped))
                {
                    // City throws when the address cannot be parsed or is not in the database; the
                    // catch below turns that into an unsuccessful result instead of letting it
                    // propagate to the property or static helper.
                    CityResponse response = reader.City(ip);
                    geoInfo.City = response.City.Name;
                    geoInfo.RegionCode = response.MostSpecificSubdivision.IsoCode;
                    geoInfo.RegionName = response.MostSpecificSubdivision.Name;
                    geoInfo.CountryCode = response.Country.IsoCode;
                    geoInfo.CountryName = response.Country.Name;
                    geoInfo.ContinentCode = response.Continent.Code;
                    geoInfo.ContinentName = response.Continent.Name;
                    geoInfo.Zipcode = response.Postal.Code;
                }
            }
            catch (Exception)
            {
                geoInfo.Success = false;
            }
            return geoInfo;
        }

    }
}
