using BRIDATOR.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Management;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml.Linq;
using System.Web;

namespace BRIDATOR.SecurityConfiguration
{
    /// <summary>
    /// Downloads the security configuration and secures the system with it.
    /// </summary>
    public class SecureConfiguration
    {
        public delegate void CallBacklog(string message);
        public delegate void CallBackError(string message);
        private string _wsUrl = String.Empty;
        private string _wsErrorUrl = String.Empty;
        private ConfigurationOptions _options = new ConfigurationOptions();
        private string _configPath = string.Empty;
        private string _enc = "0";
        private const string SALT = "YOUR_SALT_HERE";
        private const string FILENAME = "config.xml";
        private bool _isMainForm;
        private bool _isAdministrator;
        private bool _unauthorizedAccess;
        private bool _virtualMachineError;

        internal TestSecurity _testSecurity;
        internal Dictionary<string, string> _messageText;
        private StringBuilder _log = new StringBuilder();
        private CallBacklog _callBackLog;
        private CallBackError _callBackError;
        private long _programID;
        private IntPtr _windowHandle;
        private string _securityLogPath = string.Empty;
        private string _additionalWhiteLists = string.Empty;
        private string _domainWhitelists = string.Empty;
        private string _language = "ENU";
        private short _allowTaskSwitching = -1; /* The default value when not set by startsecuirty() */

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs and AgentIdentifier passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, 0, "", "", 0, 0, string.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier passed and ProgramID
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier and ProgramID is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, "", "", 0, 0, string.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier and ProgramId passed
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier, ProgramID and Machine Environment is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, "", 0, 0, string.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId and IpAddress passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID and IpAddress is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, 0, 0, string.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress and InstitutionID passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID, IpAddress and InstitutionID is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, 0, String.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress, InstitutionID and CandidateID passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="CandidateID">Candidate needs the locked Machine</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, long CandidateID
            )
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID, IpAddress, InstitutionID and CandidateID is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID, String.Empty);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress, InstitutionID , CandidateID,
        /// CallBackLog and CallBackError passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="CandidateID">Candidate needs the locked Machine</param>
        /// <param name="cbLog">delegate for Making a Call Back Log</param>
        /// <param name="cbError">delegate for Making a Call Back Error</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, long CandidateID,
                                            CallBacklog cbLog, CallBackError cbError)
        {
            //Assign the Call Back Log and call Back Error Delegates
            _callBackLog = cbLog;
            _callBackError = cbError;
            //Construct the WSUrl when the URL and AgentIdentifier, ProgramID, Environment, InstitutionID and CandidateID is passed
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID, String.Empty);
            //Construct the WS URL to enter error
            String wsErrorUrl = WSBaseURL.ToLower().Replace("getconfiguration.aspx", "errorurl.aspx");
            _wsErrorUrl = this.GenerateErrorURL(wsErrorUrl, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs and AgentIdentifier passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="Language">Language to be used in taking test</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, string Language)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier is passed
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, 0, "", "", 0, 0, Language);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId and IpAddress passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="Language">Language to be used in taking test</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, string Language)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID and IpAddress is passed
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, 0, 0, Language);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress and InstitutionID passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="Language">Language to be used in taking test</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, string Language)
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID, IpAddress and InstitutionID is passed
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, 0, Language);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress, InstitutionID and CandidateID passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="CandidateID">Candidate needs the locked Machine</param>
        /// <param name="Language">Language to be used in taking test</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, long CandidateID, string Language
            )
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID, IpAddress, InstitutionID and CandidateID is passed
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID, Language);
        }

         /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress, InstitutionID and CandidateID passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="CandidateID">Candidate needs the locked Machine</param>
        /// <param name="Language">Language to be used in taking test</param>
        /// <param name="encode">encrypt URL string</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, long CandidateID, string Language, bool encode
            )
        {
            //Construct the Webservice URL when the URL and AgentIndentifier,ProgramID, IpAddress, InstitutionID and CandidateID is passed
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _wsUrl = this.GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID, Language);
            if (encode)
                _enc = "1";
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SecureConfiguration"/> class,
        /// which calls the overloaded constructor with the WSURLs, AgentIdentifier, ProgramId,IpaDress, InstitutionID , CandidateID,
        /// CallBackLog and CallBackError passed.
        /// </summary>
        /// <param name="WSBaseURL">The Configuration File Providing Web Service Base URL.</param>
        /// <param name="AgentIdentifier">Unique Identifier for each Individual Secure Agent</param>
        /// <param name="ProgramID">Chosen Application to Lock the Machine.</param>
        /// <param name="Environment">Environment of the locked Machine</param>
        /// <param name="IPAddress">IPAddress of the locked Machine</param>
        /// <param name="InstitutionID">Institution needs the locked Machine</param>
        /// <param name="CandidateID">Candidate needs the locked Machine</param>
        /// <param name="cbLog">delegate for Making a Call Back Log</param>
        /// <param name="cbError">delegate for Making a Call Back Error</param>
        /// <param name="Language">Language to be used in taking test</param>
        public SecureConfiguration(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IPAddress, long InstitutionID, long CandidateID,
                                            CallBacklog cbLog, CallBackError cbError, string Language)
        {
            //Assign the Call Back Log and call Back Error Delegates
            _language = String.IsNullOrEmpty(Language) ? "ENU" : Language;
            _callBackLog = cbLog;
            _callBackError = cbError;
            //Construct the WSUrl when the URL and AgentIdentifier, ProgramID, Environment, InstitutionID and CandidateID is passed
            _wsUrl = GenerateURL(WSBaseURL, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID, Language);
            //Construct the WS URL to enter error
            String wsErrorUrl = WSBaseURL.ToLower().Replace("getconfiguration.aspx", "errorurl.aspx");
            _wsErrorUrl = GenerateErrorURL(wsErrorUrl, AgentIdentifier, ProgramID, Environment, IPAddress, InstitutionID, CandidateID);
        }

        /// <summary>
        /// To start the security for System URLs if it is driven by a UI
        /// </summary>
        /// <param name="isMainForm">boolean to indicate if medthod is coming from main form</param>
        /// <param name="windowHandle">Browser window handle.</param>
        /// <returns>boolean true or false.</returns>
        public bool StartSecurity(bool isMainForm, IntPtr windowHandle)
        {
            InitializeSBSecurity(isMainForm, windowHandle);
            return true;
        }

         /// <summary>
        /// To start the security for System URLs if it is driven by a UI
        /// </summary>
        /// <param name="isMainForm">boolean to indicate if medthod is coming from main form</param>
        /// <param name="windowHandle">Browser window handle.</param>
        /// <param name="allowTaskSwitching">Boolean value to allow / Disallow Task Switching.</param>
        /// <returns>boolean true or false.</returns>
        public bool StartSecurity(bool isMainForm, IntPtr windowHandle, bool allowTaskSwitching)
        {
            this._isMainForm = isMainForm;
            this._windowHandle = windowHandle;
            this._allowTaskSwitching = Convert.ToInt16(allowTaskSwitching);
            if(_testSecurity == null)
                SecureSystem();
            else if (!(_testSecurity.IsSecurityEnabled))
            {
                SecureSystem();
            }
            return true;
        }

        /// <summary>
        /// To start the security for System URLs.
        /// </summary>
        /// <param name="isMainForm">boolean to indicate if medthod is coming from main form</param>
        /// <param name="windowHandle">Browser window handle.</param>
        internal void InitializeSBSecurity(bool isMainForm, IntPtr windowHandle)
        {
            _isMainForm = isMainForm;
            _windowHandle = windowHandle;
            if (_testSecurity == null)
            {
                _testSecurity = new TestSecurity(_windowHandle);
                SecureSystem();
            }
            else if (!(_testSecurity.IsSecurityEnabled))
            {
                SecureSystem();
            }
        }

        /// <summary>
        /// To Set path of the logging library.
        /// </summary>
        public void SetLoggingPath(string loggingPath)
        {
            _securityLogPath = loggingPath;
        }

        /// <summary>
        /// For stoping the security for System URLs.
        /// </summary>
        public void StopSecurity()
        {
            try
            {
                if (null != _testSecurity)
                {
                    if (_testSecurity.IsSecurityEnabled)
                    {
                        _testSecurity.RestoreSystem();
                        IsSecurityEnabled = _testSecurity.IsSecurityEnabled;
                    }
                }
            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("StopSecurity: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
        }

        /// <summary>
        /// To override the config xml local path
        /// </summary>
        public void SetConfigXMLPath(string path)
        {
            this._configPath = path;
            string log = "Config XML path :" + path;
            this.Log(log);
        }

        /// <summary>
        /// To Set additional whitelist URLS
        /// </summary>
        /// <param name="whitelists"></param>
        public void SetAdditionalWhiteLists(string whitelists)
        {
            _additionalWhiteLists = whitelists;
            if (null != _testSecurity)
            {
                _testSecurity.WhitelistOverride = _testSecurity.WhitelistOverride + "|" + whitelists;
                _testSecurity.SetupWhitelist();
            }
        }

        /// <summary>
        /// To Set language 
        /// </summary>
        /// <param name="language"></param>
        public void SetLanguage(string language)
        {
            _language = language;
        }

        public void Log(string message)
        {
            /* Log and return if callback was defined, otherwise return. */
            if (this._callBackLog != null)
            {
                message = FormatLog(message);
                this._log.Append(message);
                this._callBackLog(message);
            }
        }

        private void ErrorCallBack(string exception)
        {
            if (_callBackError != null)
            {
                _callBackError(FormatLog(exception));
            }
        }

        private String FormatLog(string msg)
        {
            return DateTime.UtcNow.ToString("MM/dd/yyyy hh:mm:ss.ff") + "\t" + msg + Environment.NewLine;
        }

        /// <summary>
        /// To Generate Configuration Web Service URL for getting the Configuration
        /// </summary>
        /// <param name="WSBaseURL">WS URL used in configuration</param>
        /// <param name="AgentIdentifier">Agent Identifier used in configuration</param>
        /// <param name="ProgramID">Program ID used in configuration</param>
        /// <param name="Environment">Environment used in configuration</param>
        /// <param name="IpAddress">Ip Adderss used in configuration</param>
        /// <param name="InstitutionID">Institution ID used in configuration</param>
        /// <param name="CandidateID">Candidate ID used in configuration</param>
        /// <param name="Language">Language to be used in taking test</param>
        private string GenerateURL(string WSBaseURL, string AgentIdentifier, long ProgramID, string Environment, string IpAddress, long InstitutionID, long CandidateID, string Language)
        {
            string Url = String.Empty;
            try
            {
                if (!String.IsNullOrEmpty(WSBaseURL))
                {
                    Uri baseUri = new Uri(WSBaseURL);
                    String query = String.Empty;
                    _programID = ProgramID;
                    query = "AgentIdentifier=" + AgentIdentifier;
                    query += (ProgramID > 0) ? "&ProgramID=" + ProgramID : String.Empty;
                    query += (!String.IsNullOrEmpty(Environment) ? "&Environment=" + Environment : String.Empty);
                    query += (!String.IsNullOrEmpty(IpAddress) ? "&IPAddress=" + IpAddress : String.Empty);
                    query += (InstitutionID > 0) ? "&InstitutionID=" + InstitutionID : String.Empty;
                    query += (CandidateID > 0) ? "&CandidateID=" + CandidateID : String.Empty;
                    query += (!String.IsNullOrEmpty(Language) ? "&Language=" + Language : String.Empty);
                    Url = baseUri.Scheme + "://" + baseUri.Authority + baseUri.AbsolutePath;
                    if (!String.IsNullOrEmpty(query))
                    {
                        Url += "?" + query;
                    }
                }
            }
            catch (Exception ex)
            {
                this.ErrorCallBack(ex.StackTrace);
                throw;
            }
            return Url;
        }

        /// <summary>
        /// To Generate Configuration Web Service URL for getting the Configuration
        /// </summary>
        /// <param name="WSBaseErrorURL">WS Error URL used in configuration</param>
        /// <param name="AgentIdentifier">Agent Identifier used in configuration</param>
        /// <param name="ProgramID">Program ID used in configuration</param>
        /// <param name="Environment">Environment used in configuration</param>
        /// <param name="IpAddress">Ip Adderss used in configuration</param>
        /// <param name="InstitutionID">Institution ID used in configuration</param>
        /// <param name="CandidateID">Candidate ID used in configuration</param>
        private string GenerateErrorURL(string WSBaseErrorURL, string AgentIdentifier, long ProgramID, string Environment, string IpAddress, long InstitutionID, long CandidateID)
        {
            string Url = String.Empty;
            try
            {
                if (!String.IsNullOrEmpty(WSBaseErrorURL))
                {
                    Uri baseUri = new Uri(WSBaseErrorURL);
                    String query = String.Empty;
                    _programID = ProgramID;
                    query = "AgentIdentifier=" + AgentIdentifier;
                    query += (ProgramID > 0) ? "&ProgramID=" + ProgramID : String.Empty;
                    query += (!String.IsNullOrEmpty(Environment) ? "&Environment=" + Environment : String.Empty);
                    query += (!String.IsNullOrEmpty(IpAddress) ? "&IPAddress=" + IpAddress : String.Empty);
                    query += (InstitutionID > 0) ? "&InstitutionID=" + InstitutionID : String.Empty;
                    query += (CandidateID > 0) ? "&CandidateID=" + CandidateID : String.Empty;
                    Url = baseUri.Scheme + "://" + baseUri.Authority + baseUri.AbsolutePath;
                    if (!String.IsNullOrEmpty(query))
                    {
                        Url += "?" + query;
                    }
                    String logMessage = "Web service url :" + Url;
                    this.Log(logMessage);
                }
            }
            catch (Exception ex)
            {
                this.ErrorCallBack(ex.StackTrace);
                throw;
            }
            return Url;
        }
        /// <summary>
        /// To get the config xml local path
        /// </summary>
        private string GetConfigXMLPath()
        { 
            return _configPath;
        }

        private bool IsSecurityEnabled { get; set; }

        /// <summary>
        /// UrlEncode the given URL. Uses UTF8 encoding.
        /// </summary>
        /// <param name="url">URL to encode</param>
        /// <returns>Encoded URL</returns>
        private static String UrlEncode(String url)
        {
            // Encoded special characters after the '%' sign are turned to upper case
            var encoded = HttpUtility.UrlEncode(url);
            var reg = new Regex(@"%[a-f0-9]{2}");

            return reg.Replace(encoded, m => m.Value.ToUpperInvariant());
        }

        /// <summary>
        /// Will return a encoded SHA1 hash for the data passed to it
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        private string GetSHA1HashData(string data)
        {
            StringBuilder hashdata = new StringBuilder();
            try
            {
                var hasher = SHA1.Create("SHA1");
                var hashbyte = hasher.ComputeHash(Encoding.Default.GetBytes(data));
                for (int i = 0; i < hashbyte.Length; i++)
                {
                    hashdata.Append(hashbyte[i].ToString("x2"));
                }
            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("GetSHA1HashData: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
            return hashdata.ToString();
        }

        private string ReadConfigurations()
        {
            string result = string.Empty;
            try
            {
                string configURL = _wsUrl;
                //Request the Config XML from Webservice
                Uri iri = new Uri(_wsUrl);
                string query = UrlEncode(iri.Query.Replace("?", ""));
                //Create the SHA1 Hash by appending SALT for create a scode
                query += SALT;
                string strCode = GetSHA1HashData(query);
                configURL = configURL + (configURL.IndexOf("?") > 0 ? "&" : "?") + "sc=" + strCode;
                result = DownloadConfigurationXML(configURL);

            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("getWSSecuirtyConfig: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
            return result;

        }

        internal bool PostViolation(bool VMSecurityViolation, string processName)
        {
            string errorURL = _wsErrorUrl;
            bool result = false;

            try
            {
                string query = string.Empty;

                if (VMSecurityViolation)
                    query += "&ErrorType=2";
                else
                {
                    query += "&ProcessName=" + processName;
                    query += "&ErrorType=1";
                }

                if (query.Trim().Length > 0)
                {
                    errorURL += errorURL.Contains("?") ?  query : "?" + query;
                }

                return DoHttpGet(this.GenerateStrongURL(errorURL));
            }
            catch (Exception ex)
            {
                string logMessage = "Error in PostViolation - " + ex.StackTrace;
                ErrorCallBack(logMessage);
                return result;
            }
        }

        private static bool DoHttpGet(string configURL)
        {
            bool result = false;

            HttpWebRequest wr = (HttpWebRequest)WebRequest.Create(new Uri(configURL));
            wr.Method = "GET";

            using (HttpWebResponse response = (HttpWebResponse)wr.GetResponse())
            {
                if (response.StatusCode == HttpStatusCode.OK)
                    result = true;
            }

            return result;
        }

        private string GenerateStrongURL(string Url)
        {
            string configURL = Url;
            Uri iri = new Uri(Url);
            string query = UrlEncode(iri.Query.Replace("?", ""));
            query += SALT;
            string strCode = GetSHA1HashData(query);
            return configURL + (configURL.IndexOf("?") > 0 ? "&" : "?") + "sc=" + strCode;
        }

        private bool IsHttps(string url)
        {
            Uri uri = new Uri(url);
            if (uri.Scheme.ToLower() == "https")
                return true;

            return false;
        }

        private string GenerateSecureURL(string configURL)
        {
            configURL = StripQueryStringParameters(configURL, "sc");
            Uri iri = new Uri(configURL);
            string query = UrlEncode(iri.Query.Replace("?", ""));
            query += SALT;
            string strCode = GetSHA1HashData(query);
            configURL = configURL + (configURL.IndexOf("?") > 0 ? "&" : "?") + "sc=" + strCode;
            return configURL;
        }

        /// <summary>
        /// Remove parameters from query string
        /// </summary>
        /// <param name="originalQueryString">Orginal Query string</param>
        /// <param name="queryStringParameter">Query String parameters</param>
        /// <returns>string</returns>
        private string StripQueryStringParameters(string originalQueryString, string queryStringParameter)
        {
            string newQueryString = string.Empty;
            string originalQueryStringLower = string.Empty;
            if ((originalQueryString != null) && (originalQueryString.Length > 0))
            {
                originalQueryStringLower = originalQueryString.ToLower();

                newQueryString = originalQueryString;

                bool foundFirstItem = false;

                if (originalQueryStringLower.Length > 0)
                {

                    int queryStringParameterLength = queryStringParameter.Length;

                    int paramLocationToRemove = originalQueryStringLower.IndexOf("&" + queryStringParameter + "=");
                    if (paramLocationToRemove == -1)
                    {
                        paramLocationToRemove = originalQueryStringLower.IndexOf(queryStringParameter + "=");
                        foundFirstItem = true;
                    }

                    if (paramLocationToRemove != -1)
                    {
                        int parameterEndLocation = originalQueryStringLower.IndexOf("&", paramLocationToRemove + queryStringParameterLength);

                        if (parameterEndLocation != -1)
                        {
                            newQueryString = newQueryString.Replace(newQueryString.Substring(paramLocationToRemove, (foundFirstItem) ? parameterEndLocation - paramLocationToRemove + 1 : parameterEndLocation - paramLocationToRemove), string.Empty);
                        }
                        else
                        {
                            newQueryString = newQueryString.Replace(newQueryString.Substring(paramLocationToRemove), string.Empty);
                        }
                    }
                }

            }
            return newQueryString;

        }

        internal void ShowOverriderMessage(string key, string defaultMessage = "")
        {
            string message = string.Empty;

            if (_messageText != null)
                _messageText.TryGetValue(key, out message);

            if (string.IsNullOrEmpty(message))
                message = defaultMessage;
                
            MessageBox.Show(message, "Security", MessageBoxButtons.OK);
        }

        private string DecryptWithALP(string value)
        {
            return EncryptionHelper.DecryptWithALP(value);
        }

        private bool SetSecurityProtocol()
        {
            bool result = false;
            try
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                result = true;
            }
            catch (Exception)
            {
            }
            return result;
        }
        /// <summary>
        /// Downloads the configurations xml.
        /// </summary>
        /// <param name="configURL"></param>
        /// <param name="requestHttp">if set to <c>true</c> [request HTTP].</param>
        /// <returns></returns>
        private string DownloadConfigurationXML(string configURL, bool requestHttp = false)
        {
            string result = string.Empty;
            WebClient wb = new WebClient();

            if (!(IsHttps(configURL)) && !requestHttp)
            {
                configURL = configURL.ToLower().Replace("http", "https");
                Log("Changing http to https");
            }

            try
            {
                configURL = GenerateSecureURL(configURL);
                wb.Encoding = Encoding.UTF8;
                result = wb.DownloadString(configURL);
                string hash = wb.ResponseHeaders["X-ITS-Hash"];

                if (!ValidateScCode(result, hash))
                {
                    ShowOverriderMessage("SecurityConfigTampered", "Security configurations tampered with, will not proceed further.");
                    CloseBrowser();
                    return string.Empty;
                }

                if (!String.IsNullOrEmpty(result))
                {
                    if (_enc == "1")
                        result = DecryptWithALP(result);

                    if (!requestHttp)
                        LoadSecurityFromWS(hash, result);
                }
                else
                {
                    if (!requestHttp)
                        LoadSecurityFromCache();
                }
            }
            catch (WebException wex)
            {
                HttpWebResponse resp = (HttpWebResponse)wex.Response;

                if (IsHttps(configURL))
                {
                    configURL = configURL.ToLower().Replace("https", "http");

                    if (!string.IsNullOrEmpty(DownloadConfigurationXML(configURL, true)))
                    {
                        if (SetSecurityProtocol())
                        {
                            configURL = configURL.ToLower().Replace("http", "https");
                            result = DownloadConfigurationXML(configURL, false);
                        }
                        else
                        {
                            string message = @"We are unable to provide a secure connection to the %domain% domain. Please verify that this device has the KB 4099633 Windows security patch installed and try again. %newline% %newline%Install this update by going to Start > Control Panel > System and Security > Windows Update and clicking ""Check for updates"" %newline% %newline%Click OK to find more info on Windows Update or visit %URL% %newline% Click Cancel to exit".Replace("%domain%", GetDomain(configURL)).Replace("%newline%",Environment.NewLine).Replace("%URL%","https://goo.gl/JuMwHg");
                            if (ShowMessageOkCancel(message) == DialogResult.OK)
                                System.Diagnostics.Process.Start("https://goo.gl/JuMwHg");
                            CloseBrowser();
                        } 
                    }
                }
                else
                {
                    if (resp == null)
                    {
                        if (requestHttp)
                            LoadSecurityFromCache();
                    }
                    else if (resp.StatusCode == HttpStatusCode.BadRequest || resp.StatusCode == HttpStatusCode.InternalServerError)
                    {
                        ShowOverriderMessage("SERVERPROBLEM", "We are currently experiencing connection issues. Please close the secure browser and try again later.");
                        CloseBrowser();
                    }
                    else
                        throw;
                }
            }
            catch (Exception ex)
            {
                string logMessage = "getWSSecuirtyConfig: " + ex.StackTrace;
                ErrorCallBack(logMessage);
                throw;
            }

            return result;
        }

        private string GetDomain(string wsUrl)
        {
            Uri wsURI = new Uri(wsUrl);
            return wsURI.Host;
        }
        
        /// <summary>
        /// Cache the downloaded config xml and load the security from it
        /// </summary>
        private void LoadSecurityFromWS(string hash, string xml)
        {
            if (string.IsNullOrEmpty(_configPath))
            {
                bool checkFileExists = false;
                _configPath = GetConfigFilePath(checkFileExists);
            }

            File.WriteAllText(_configPath, hash + xml);
            this._options = GetConfiguration(xml);
            SetSecurity();
        }

        /// <summary>
        /// To get the Configuration and Configure Security Object
        /// </summary>
        private void GetConfigurations()
        {
            try
            {
                //Reade the Configurations from Web Service
                 ReadConfigurations();
            }
            catch (Exception ex)
            {
                string logMessage = "setSecuirtyConfig: " + ex.StackTrace;
                ErrorCallBack(logMessage);
                throw;
            }
        }

        /// <summary>
        /// Get the configuration file path
        /// </summary>
        private string GetConfigFilePath(bool checkFileExists)
        {
            string folder = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath);

            //get xml path. programID_language_config.xml
            var filename = _programID + "_" + this._language + "_" + FILENAME;
            var fullPath = Uri.UnescapeDataString(new Uri(Path.Combine(folder, filename)).AbsolutePath);

            //check new filename, if does not exist check old filename
            if (checkFileExists && !File.Exists(fullPath))
            {
                //programID_config.xml
                filename = _programID + "_" + FILENAME;
            }
            fullPath = Uri.UnescapeDataString(new Uri(Path.Combine(folder, filename)).AbsolutePath);

            //cache needed
            if (checkFileExists && !File.Exists(fullPath))
            {
                ShowMessage("Cache XML not found!");
                CloseBrowser();
            }
            return fullPath;
        }

        /// <summary>
        /// Load the config xml from cache
        /// </summary>
        private void LoadSecurityFromCache()
        {
            if (string.IsNullOrEmpty(_configPath))
            {
                bool checkFileExists = true;
                _configPath = GetConfigFilePath(checkFileExists);
            }

            string strCache = File.ReadAllText(_configPath);
            string xml = strCache.Substring(strCache.IndexOf("<"));
            string hash = strCache.Substring(0, strCache.IndexOf("<"));

            if (!ValidateScCode(xml, hash))
            {
                ShowMessage("XML not valid");
                CloseBrowser();
                return;
            }

            this._options = GetConfiguration(xml);
            SetSecurity();
        }

        private void ShowMessage(string message, string messageboxTitle)
        {
            MessageBox.Show(new Form { TopMost = true }, message, messageboxTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Show OKCancel MessageBox if Secure Configuration has some problem
        /// </summary>
        /// <param name="message"></param>
        /// <returns>DialogResult</returns>
        private DialogResult ShowMessageOkCancel(string message)
        {
            return MessageBox.Show(message, "Secure browser", MessageBoxButtons.OKCancel);
        }
        /// <summary>
        /// Show MessageBox if Secure Configuration has some problem
        /// </summary>
        /// <param name="message"></param>
        private void ShowMessage(string message)
        {

            ShowMessage(message, "");
        }

        /// <summary>
        /// Close Browser before exit
        /// </summary>
        private void CloseBrowser()
        {
            StopSecurity();
            System.Diagnostics.Process.GetCurrentProcess().Kill();

        }

        /// <summary>
        ///  Load configuration options from Webservice
        /// </summary>
        private ConfigurationOptions GetConfiguration(string config)
        {
            ConfigurationOptions options = new ConfigurationOptions();
            
            if (!String.IsNullOrEmpty(config))
            {

                _messageText = new Dictionary<string, string>();
                XDocument xmlDoc = XDocument.Parse(config);
                if (xmlDoc.Root.Element("Configuration").Element("ApplicationWhitelist") != null)
                    options.WhiteList = xmlDoc.Root.Element("Configuration").Element("ApplicationWhitelist").Value;

                if (!String.IsNullOrEmpty(_additionalWhiteLists))
                    options.WhiteList = options.WhiteList + (!string.IsNullOrEmpty(options.WhiteList) ? "|" : string.Empty) + _additionalWhiteLists;

                if (xmlDoc.Root.Element("Configuration").Element("ProcessBlacklist") != null)
                    options.BlackList = xmlDoc.Root.Element("Configuration").Element("ProcessBlacklist").Value;

                if (xmlDoc.Root.Element("Configuration").Element("ExitList") != null)
                    options.ExitList = xmlDoc.Root.Element("Configuration").Element("ExitList").Value;

                if (xmlDoc.Root.Element("Configuration").Element("DomainWhitelist") != null)
                    _domainWhitelists = xmlDoc.Root.Element("Configuration").Element("DomainWhitelist").Value;

                long optionsNum = 0;

                if (xmlDoc.Root.Element("Configuration").Element("Options") != null)
                    optionsNum = (long.TryParse(xmlDoc.Root.Element("Configuration").Element("Options").Value, out optionsNum) ? optionsNum : 0);

                if (optionsNum > 0)
                {
                    options.AllowTaskSwitching = ((optionsNum & 1) == 1);
                    options.AllowVirtualMachines = ((optionsNum & 2) == 2);
                    options.AllowNonAdmin = ((optionsNum & 4) == 4);
                    options.ExitCtrlAltDel = ((optionsNum & 64) == 64);
                    options.ExitIfApplicationNotPaused = ((optionsNum & 16) == 16);
                    options.ExitIfBlacklistNotPaused = ((optionsNum & 32) == 32);
                    options.ClearCacheBefore = ((optionsNum & 2048) == 2048);
                    options.ClearCacheAfter = ((optionsNum & 4096) == 4096);
                    options.ScriptActivated = ((optionsNum & 8) == 8);
                    options.EnableRefresh = ((optionsNum & 8192) == 8192);
                }

                if (xmlDoc.Root.Element("Configuration").Element("SecurityLevel") != null)
                    options.SecurityLevel = Convert.ToInt16(xmlDoc.Root.Element("Configuration").Element("SecurityLevel").Value);

                if (xmlDoc.Root.Element("Configuration").Element("Interval") != null)
                {

                    int interval = 0;
                    interval = (Int32.TryParse(xmlDoc.Root.Element("Configuration").Element("Interval").Value, out interval) ? interval : 0);
                    options.SecurityInterval = interval;
                }

                if (xmlDoc.Root.Element("Messages") != null)
                {
                    foreach (XElement message in xmlDoc.Root.Element("Messages").Elements("Message"))
                    {
                        _messageText.Add(message.Attribute("Key").Value, message.Value);
                    }
                }
            }
            return options;
        }

        private bool ValidateScCode(string responseXML, string hash)
        {
            // Client making hash
            string strValue = GenerateBase64Hash(responseXML, SALT);
            // Server making hash and returning to client
            // we need to compare 
            if (!string.Equals(hash, strValue, StringComparison.OrdinalIgnoreCase))
                return false;

            return true;
        }

        /// <summary>
        /// to generate has using salt
        /// </summary>
        /// <param name="strValue"></param>
        /// <param name="salt"></param>
        /// <returns></returns>
        private string GenerateBase64Hash(string strValue, string salt)
        {
            string base64EncodedStr = Base64Encode(strValue);
            string strCompare = base64EncodedStr + salt;
            string strCode = GetSHA1HashData(strCompare);
            return strCode;
        }

        /// <summary>
        /// to base 64
        /// </summary>
        /// <param name="plainText"></param>
        /// <returns></returns>
        private static string Base64Encode(string plainText)
        {
            var plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText);
            return System.Convert.ToBase64String(plainTextBytes);
        }

        /// <summary>
        /// Check if the application is running as Administrator or not
        /// </summary>
        /// <returns></returns>
        private bool IsRunningAsAdministrator()
        {
            WindowsPrincipal principal = new WindowsPrincipal(WindowsIdentity.GetCurrent());
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// To Setup the Javascript interfacr for TestSecurity
        /// </summary>
        private void SetupJavascriptInterface()
        {
            IsSecurityEnabled = _testSecurity.IsSecurityEnabled;
        }

        private String GetDomainString(string url, string separator)
        {
            string domainString = string.Empty;
            try
            {
                if (!String.IsNullOrEmpty(url))
                {
                    Uri tURI = new Uri(url);
                    url = tURI.Host;
                    if (url.Split(".".ToCharArray()).Length >= 2)
                    {
                        domainString = separator + "*." + url + separator + url;
                    }
                    else
                    {
                        domainString = separator + url;
                    }
                }
            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("GetDomainString: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
            return domainString;
        }

        /// <summary>
        /// To Setup Domain Whitelist before
        /// </summary>
        private void SetupDomainWhitelist()
        {
            try
            {
                if (_testSecurity != null)
                {
                    this._options.DomainWhitelist = ((_domainWhitelists + GetDomainString(this._options.StartUpURL, "\n")).TrimStart("\n".ToCharArray()) +
                        GetDomainString(this._options.AltURL, "\n") + "\nabout\njavascript").Split("\n".ToCharArray());
                }
            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("SetupDomainWhitelist: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
        }

        /// <summary>
        /// To Secure the System by calling _testSecurity.SecureSystem function
        /// </summary>
        private void SecureSystem()
        {
            try
            {
                //Configure Whitelist,Blacklist, restrict URLS, enable or disable TestSecuriy
                 GetConfigurations();
            }
            catch (Exception ex)
            {
                string logMessage = String.Concat("SecureSystem: ", ex.StackTrace);
                ErrorCallBack(logMessage);
                throw;
            }
        }

        /// <summary>
        /// To configure the TestSecurity object with configurations from Webservice
        /// </summary>
        private bool SetSecurity()
        {
            bool IsSecured = false;
            _testSecurity = new TestSecurity(_windowHandle);
            IsSecured = true;

            if (!string.IsNullOrWhiteSpace(_securityLogPath))
            {
                _testSecurity.SetLogPath(_securityLogPath);
                _testSecurity.EnableLog(true);
            }

            _testSecurity.WhitelistOverride = _options.WhiteList;
            _testSecurity.BlacklistOverride = _options.BlackList;
            _testSecurity.ExitlistOverride = _options.ExitList;
            _testSecurity.SetupWhitelist();
            _testSecurity.SetupBlacklist();
            _testSecurity.SetupExitlist();
            _testSecurity.ConfiguredLogging = true;
            _testSecurity.AllowVirtualMachine = _options.AllowVirtualMachines;
            _testSecurity.AllowNonAdmin = _options.AllowNonAdmin;
            _testSecurity.ExitIfCtrlAltDel = _options.ExitCtrlAltDel;
            _testSecurity.ExitIfApplicationNotPaused = _options.ExitIfApplicationNotPaused;
            _testSecurity.ExitIfBlacklistNotPaused = _options.ExitIfBlacklistNotPaused;
            _testSecurity.IsSecurityEnabled = _options.SecurityEnabled;
            _testSecurity.ClearCacheAfter = _options.ClearCacheAfter;
            _testSecurity.ClearCacheBefore = _options.ClearCacheBefore;
            _testSecurity.SetSecurityInterval(_options.SecurityInterval);
            _testSecurity.ScriptActivated = _options.ScriptActivated;
            
            if (_allowTaskSwitching == -1)
                _testSecurity.ConfigureAllowTaskSwitching(_options.AllowTaskSwitching);
            else
                _testSecurity.ConfigureAllowTaskSwitching(Convert.ToBoolean(_allowTaskSwitching));

            _testSecurity.ConfigureAllowRefresh(_options.EnableRefresh);

            OnEnableSecurity(_windowHandle, _options.SecurityLevel);

            //Check if it is a virtual environment, if so configured not to run
            _testSecurity.IsVirtualMachine();

            if (this._isMainForm) // If call from the main form
            {
                _isAdministrator = this.IsRunningAsAdministrator();

                int hwnd = _windowHandle.ToInt32();

                if (_isAdministrator || (_testSecurity.AllowNonAdmin))
                {
                    if (_testSecurity.ScriptActivated == false)
                    {
                        if ((!_testSecurity.AllowVirtualMachine) && _testSecurity.IsVirtualMachine())
                        {
                            _virtualMachineError = true;
                            string logMessage = String.Concat("SecureSystem: ", "This application cannot be run inside of a virtual machine.");
                            ErrorCallBack(logMessage);
                            IsSecured = false;
                        }
                        else 
                        {
                            if (String.IsNullOrEmpty(_options.StartUpURL) || !_testSecurity.SecureSystem(hwnd))
                            {
                                _unauthorizedAccess = true;
                                string logMessage = String.Concat("SecureSystem: ", "Startup URL is empty or cannot start secure system");
                                ErrorCallBack(logMessage);
                                IsSecured = false;
                            }
                        }
                    }
                }

                SetupJavascriptInterface();
                SetupDomainWhitelist();
            }
            return IsSecured;
        }

        /// <summary>
        /// Done work when security is enabled
        /// </summary>
        /// <param name="windowsHandle">window handle to be secured</param>
        /// <param name="args">security level</param>
        private void OnEnableSecurity(IntPtr windowsHandle, int args)
        {
            if (_testSecurity != null)
            {
                if (!_testSecurity.IsSecurityEnabled && args > 0)
                {
                    switch (args)
                    {
                        case 1:
                            _testSecurity.ConfigureAllowMalwareProcessing(false);
                            _testSecurity.ConfigureNoBlacklistProcessing(true);
                            _testSecurity.ConfigureHideApplicationsOnly(false);
                            break;
                        case 2:
                            _testSecurity.ConfigureAllowMalwareProcessing(true);
                            _testSecurity.ConfigureNoBlacklistProcessing(true);
                            _testSecurity.ConfigureHideApplicationsOnly(false);
                            break;
                        case 3:
                            _testSecurity.ConfigureAllowMalwareProcessing(true);
                            _testSecurity.ConfigureNoBlacklistProcessing(false);
                            _testSecurity.ConfigureHideApplicationsOnly(false);
                            break;
                        case 4:
                            _testSecurity.ConfigureAllowMalwareProcessing(true);
                            _testSecurity.ConfigureNoBlacklistProcessing(false);
                            _testSecurity.ConfigureHideApplicationsOnly(true);
                            break;
                    }
                }

                _testSecurity.SecureSystem(windowsHandle.ToInt32());
                IsSecurityEnabled = _testSecurity.IsSecurityEnabled;
            }
        }
    }
}
