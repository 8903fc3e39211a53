using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Xml;
using System.Web.SessionState;
using System.IO;
using System.Configuration;
using System.Text;
using System.Web.Caching;

namespace BRIDATOR.Configuration
{
	/// <summary>
	/// Provides access to program configuration settings.
	/// </summary>
	public class ProgramConfiguration
	{
		// See the PROGRAM_CONFIGURATION_PATH property
		private static string programConfigPath=null;
		// Used as a lock for the singleton
		private static object lockObject = new object();

        /// <summary>
        /// Database security levels used when retrieving connection strings.
        /// </summary>
        public enum EnumSecurityLevel
        {
            /// <summary>
            /// Read only permissions to all tables.
            /// </summary>
            ReadOnlyAll = 0,
            /// <summary>
            /// Read only permissions for results and raw data.
            /// </summary>
            ResultAccess = 1,
            /// <summary>
            /// Read only permissions for candidate, program, configuration, picklists, and test.
            /// </summary>
            CandidateAccess = 2,
            /// <summary>
            /// Read only for user, channel, program, and test.
            /// </summary>
            OrderAccess = 3,
            /// <summary>
            /// Read only limited access.
            /// </summary>
            RestrictedAccess = 4
        }

        private const string BRIDATOR_CONNECTION_TEMPLATE = "uid={@UID};pwd={@PWD};server={@SERVER};database={@DB}";
        private const string ITSDIR_DBNAME = "Directory";
        private const string ITSDIR_TABLENAME = "tblDatabases";
        private const string ITSDIR_PROGRAMTABLENAME = "ProgramDatabases";
        

		/// <summary>
		/// This program points to the default program configuration directory.
		/// </summary>
		/// <remarks>
		/// If our production datacenter, where we host your configuration file, should ever require a path change, this would be the place to update.
		/// </remarks>
		public static string PROGRAM_CONFIGURATION_PATH
		{
			private get
			{
				// Are we in a singleton condition?
				if(programConfigPath == null)
				{
					// Modifying a critical value so we have to lock the object
					lock(lockObject)
					{
						// Double-check pattern within the lock to make sure we should be creating our object right now
						if(programConfigPath == null)
						{
							// Check for AppSetting value.  If it's null, we'll build it.
							programConfigPath = ConfigurationManager.AppSettings["CONFIGURATION_FILE_LOCATION"];
                     
							if(programConfigPath == null || programConfigPath.Length == 0)
							{
								programConfigPath = Utilities.BRIDATOR_ROOT_DIR + Path.DirectorySeparatorChar + "Program Configuration";
							}
						}
					}
				}

				return programConfigPath;
			}
			set
			{
				// Lock our critical section and
				// Make the entire set block atomic
				// The get property can exit (check programConfigPath) anytime without releasing the lock (doesn't modify)
				lock(lockObject)
				{
					if(value != null && value.Length > 0  )
					{
						if(value.EndsWith("\\", StringComparison.Ordinal))
						{
							programConfigPath = value.Substring(0, value.Length-1);
						}
						else
						{
							programConfigPath = value;
						}
					}
					else
					{
						programConfigPath = value;
					}
				}
			}
		}
        /// <summary>
        /// This function is used for when ShadowCopyFiles = true in the web.config.  This allows us to explicitly
        /// load the assembly path and register it as a file dependency.
        /// </summary>
        /// <returns>Assembly Location</returns>
        public static string GetAssemblyLocation()
        {
            System.Reflection.Assembly r = System.Reflection.Assembly.GetExecutingAssembly();
            string strReturn = null;

            // This applicaition doesn't support shadow copy, return the normal path
            if(AppDomain.CurrentDomain.ShadowCopyFiles == false)
                return r.Location;

            // This application uses shadow copy, return the shadow copy path
            Uri codeBaseURL = new Uri(r.CodeBase);
            strReturn = codeBaseURL.LocalPath;
            return strReturn;
        }
        #region Configuration Retrieval

        /// <summary>
        /// Returns the completed restart type
        /// </summary>
        /// <returns></returns>
        public static int GetCompletedRestartType()
        {
            return GetCompletedRestartType(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Returns the completed restart type
        /// </summary>
        /// <param name="lngProgramId"></param>
        /// <returns></returns>
        public static int GetCompletedRestartType(long lngProgramId)
        {
            string returnResult = GetProgramConfiguration(lngProgramId, "CompletedRestartType", true);
            if (returnResult != null && returnResult.Length > 0)
            {
                return Convert.ToInt32(returnResult);
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Returns the completed restart disable timing boolean value
        /// </summary>
        /// <returns></returns>
        public static bool GetCompletedRestartDisableTiming()
        {
            return GetCompletedRestartDisableTiming(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Returns the completed restart disable timing boolean value
        /// </summary>
        /// <param name="lngProgramId"></param>
        /// <returns></returns>
        public static bool GetCompletedRestartDisableTiming(long lngProgramId)
        {
            string returnResult = GetProgramConfiguration(lngProgramId, "CompletedRestartDisableTiming", true);
            if (returnResult != null && returnResult.Length > 0)
            {
                return bool.Parse(returnResult);
            }
            return false;
        }

		/// <summary>
		/// Retrieves the resource location from the program configuration XML file.
		/// </summary>
		/// <returns>String containing the resource location.</returns>
		public static string GetResourceLocation()
		{
			return GetResourceLocation(ProgramConfiguration.GetDefaultProgramID());
		}

        /// <summary>
        /// Retrieves the resource location from the program configuration file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>String containing the resource location.</returns>
        public static string GetResourceLocation(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "ResourceLocation", true);
            if (strReturn != null && strReturn.Length > 0)
                return strReturn;
            else
            {
                string strPath = Utilities.BRIDATORWebsiteRootPhysicalPath + Path.DirectorySeparatorChar +
                                    "Resources" + Path.DirectorySeparatorChar + lngProgramId.ToString();
                return strPath;
            }
        }

		/// <summary>
		/// Retrieves the trace percentage from the program configuration file.
		/// </summary>
		/// <returns>Double containing the trace percentage.</returns>
		public static double GetTracePercentage()
		{
			return GetTracePercentage(ProgramConfiguration.GetDefaultProgramID());
		}

        /// <summary>
        /// Retrieves the trace percentage from the program configuration file.
        /// </summary>
        /// <returns>Double containing the trace percentage.</returns>
        public static double GetTracePercentage(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "TracePercentage", true);
            double dblReturn = 0;
            double.TryParse(strReturn,out dblReturn);
            return dblReturn;
        }

		/// <summary>
		/// Retrieves the Compress Media setting from the program configuration file. Media caching is deprecated.
		/// </summary>
		/// <returns>boolean containing the result.</returns>
        [Obsolete("Use 'GetCompressMedia' instead, cache compression is no longer configurable per program. Media caching is deprecated.")]
		public static bool GetCompressMedia()
		{
			return GetCompressMedia(ProgramConfiguration.GetDefaultProgramID());
		}

        /// <summary>
        /// Retrieves the Compress Media setting from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <returns>boolean containing the result.</returns>
        [Obsolete("Use 'GetCompressMedia' instead, cache compression is no longer configured per program. Media caching is deprecated.")]
        public static bool GetCompressMedia(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "CompressMedia", true);
            bool blnReturn = false;
            if (strReturn.Equals("1"))
                blnReturn = true;

            return blnReturn;
        }

		/// <summary>
		/// Retrieves the Compress Content setting from the program configuration file. Cache compression is enabled by default.
		/// </summary>
		/// <returns>boolean containing the result.</returns>
		public static bool GetCompressContent()
		{
			return GetCompressContent(ProgramConfiguration.GetDefaultProgramID());
		}

        /// <summary>
        /// Retrieves the Compress Content setting from the program configuration file. Cache compression is enabled by default.
        /// </summary>
        /// <returns>boolean containing the result.</returns>
        public static bool GetCompressContent(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "CompressContent", true);
            bool blnReturn = true;
            if (strReturn.Equals("0"))
                blnReturn = false;

            return blnReturn;
        }

		/// <summary>
		/// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
		/// </summary>
		/// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
		public static string GetMediaCachePath()
		{
			return GetMediaCachePath(ProgramConfiguration.GetDefaultProgramID());
		}

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "MediaCachePath", true, null, null, null);
            if (strReturn != null && strReturn.Length > 0)
            {
                return strReturn;
            }
            return string.Empty;
        }

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="strTestName">Indicates which configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(string strTestName)
        {
            return ProgramConfiguration.GetMediaCachePath(ProgramConfiguration.GetDefaultProgramID(), strTestName);
        }

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="strTestName">Indicates which configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(long lngProgramId, string strTestName)
        {
            return ProgramConfiguration.GetMediaCachePath(lngProgramId, strTestName, null);
        }

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(string strTestName, string strFormName)
        {
            return ProgramConfiguration.GetMediaCachePath(ProgramConfiguration.GetDefaultProgramID(), strTestName, strFormName);
        }

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <param name="strPlatform">Indicates which platform configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(string strTestName, string strFormName, string strPlatform)
        {
            return ProgramConfiguration.GetMediaCachePath(ProgramConfiguration.GetDefaultProgramID(), strTestName, strFormName, strPlatform);
        }
        
        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(long lngProgramId, string strTestName, string strFormName)
        {
            return ProgramConfiguration.GetMediaCachePath(lngProgramId, strTestName, strFormName, null);
        }

        /// <summary>
        /// Retrieves the Media Cache Path from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <param name="strPlatform">Indicates which platform configuration to use.</param>
        /// <returns>String containing the Media Cache Path.</returns>
        [Obsolete("Use 'GetMediaCachePath' instead.Media caching is deprecated.")]
        public static string GetMediaCachePath(long lngProgramId, string strTestName, string strFormName, string strPlatform)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "MediaCachePath", true, strTestName, strFormName, strPlatform);
            if (strReturn != null && strReturn.Length > 0)
            {
                return strReturn;
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Retrieves the Media Check File from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <param name="strPlatform">Indicates which platform configuration to use.</param>
        /// <returns>String containing the Media Check File name.</returns>
        [Obsolete("Use 'GetMediaCheckFile' instead.Media caching is deprecated.")]
        public static string GetMediaCheckFile(long lngProgramId, string strTestName, string strFormName, string strPlatform)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "MediaCheckFile", true, strTestName, strFormName, strPlatform);
            if (strReturn != null && strReturn.Length > 0)
            {
                return strReturn;
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Retrieves the result location from the program configuration XML file.
        /// </summary>
        /// <returns>String containing the result location.</returns>
        public static string GetResultLocation()
        {
            return GetConnectionString(EnumSecurityLevel.ResultAccess);
        }

        /// <summary>
        /// Retrieves the result location from the program configuration XML file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>String containing the result location.</returns>
        public static string GetResultLocation(long lngProgramId)
        {
            return GetConnectionString(lngProgramId, EnumSecurityLevel.ResultAccess);
        }

        /// <summary>
        /// Retrieves the result location from the program configuration XML file.
        /// </summary>
        /// <param name="securityLevel">The type of result location you're after; Results, Raw Data, Etc.</param>
        /// <returns>String containing the result location.</returns>
        [Obsolete("Refer to BRIDATOR.Retrieval.ApplicationLibrary.Utilities.GetRawDataResultConnectionPool(IDataReader reader)")]
        public static string GetResultLocation(long lngProgramId, EnumSecurityLevel securityLevel)
        {
            return GetConnectionString(lngProgramId, securityLevel);
        }

        /// <summary>
        /// Retrieves the resource type from the program configuration file.
        /// </summary>
        /// <returns>Int containing the resource type.</returns>
        public static int GetResourceType()
        {
            return ProgramConfiguration.GetResourceType(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the resource type from the program configuration file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>Int containing the resource type.</returns>
        public static int GetResourceType(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "ResourceType", true);
            if (strReturn != null && strReturn.Length > 0)
            {
                return Convert.ToInt32(strReturn);
            }
            else
            {
                return 0;
            }
            
        }

        /// <summary>
        /// Retrieves the result type from the program configuration XML file.
        /// </summary>
        /// <returns>Int containing the result type.</returns>
        public static int GetResultType()
        {
            return GetResultType(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the result type from the program configuration XML file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>Int containing the result type.</returns>
        public static int GetResultType(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "ResultType", true);
            if (strReturn != null && strReturn.Length > 0)
                return Convert.ToInt32(strReturn);
            else
            {
                return 1;
            }
        }

        /// <summary>
        /// Retrieves the Backup Location from the configuration file.
        /// </summary>
        /// <returns>String containing the Backup Location.</returns>
        public static string GetBackupLocation()
        {
            return GetBackupLocation(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the Backup Location from the program configuration file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>String containing the Backup Location.</returns>
        public static string GetBackupLocation(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "BackupLocation", true);
            if (strReturn != null && strReturn.Length > 0)
            {
                return strReturn;
            }
            else
            {
                return Utilities.BRIDATORWebsiteRootPhysicalPath + Path.DirectorySeparatorChar + "Backups";
            }
        }

        /// <summary>
        /// Retrieves the interval to update the Public Cache from the program configuration file.
        /// </summary>
        /// <returns>Number of hours to expire the cache.</returns>
        public static double GetHoursToExpirePublicCache()
        {
            return GetHoursToExpirePublicCache(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the interval to update the Public Cache from the program configuration file.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>Number of hours to expire the cache.</returns>
        public static double GetHoursToExpirePublicCache(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "ExpirePublicCache", true);
            if (strReturn.Length > 0)
                return Convert.ToDouble(strReturn);
            else
                return 24D;
        }

        /// <summary>
        /// Retrieves the Cache Duration (Weeks, Months) from the program configuration file
        /// </summary>
        /// <returns>Number of months to expire the cache.</returns>
        public static int GetStringCacheType()
        {
            return GetStringCacheType(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the Cache Duration (Weeks, Months) from the program configuration file
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>Number of months to expire the cache.</returns>
        public static int GetStringCacheType(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "StringCacheType", true);
            if (strReturn.Length > 0)
                return Convert.ToInt32(strReturn);
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Retrieves the media cache type from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <returns><see cref="BRIDATOR.Retrieval.ApplicationLibrary.Utilities.MediaCacheType">MediaCacheType</see> for program.</returns>
        public static int GetMediaCacheType()
        {
         return GetMediaCacheType(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the media cache type from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns><see cref="BRIDATOR.Retrieval.ApplicationLibrary.Utilities.MediaCacheType">MediaCacheType</see> for program.</returns>
        public static int GetMediaCacheType(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "MediaCacheType", true);
            if(strReturn != null && strReturn.Length > 0)
                return Convert.ToInt32(strReturn);
            else
            {
                return 1;
            }
        }

        /// <summary>
        /// Retrieves the media maximum size from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <returns>The maximum file-size allowable for media.</returns>
        public static long GetMediaMaxSize()
        {
            return ProgramConfiguration.GetMediaMaxSize(ProgramConfiguration.GetDefaultProgramID());
        }

        /// <summary>
        /// Retrieves the media maximum size from the program configuration file. Media caching is deprecated.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <returns>The maximum file-size allowable for media.</returns>
        public static long GetMediaMaxSize(long lngProgramId)
        {
            string strReturn = GetProgramConfiguration(lngProgramId, "MediaMaxSize", true);
            if (strReturn != null && strReturn.Length > 0)
                return Convert.ToInt64(strReturn);
            else
            {
                return 2097152L; // 2 Megs
            }
        }

        #endregion
		
		
		#region Policy Methods
		#region Configuration Retrieval

		/// <summary>
		/// Returns the program configuration for the given program context.
		/// </summary>
		/// <param name="programName">The program name to use.</param>
		/// <returns>String containing the program configuration path.</returns>
		/// <remarks>This path points to the proper program configuration misc. directory for the given program.</remarks>
		internal static string GetProgramConfigurationPath(string programName)
		{
			return PROGRAM_CONFIGURATION_PATH + Path.DirectorySeparatorChar + programName + Path.DirectorySeparatorChar;
		}

        /// <summary>
        /// Retrieves a custom property from the program configuration file.
        /// </summary>
        /// <param name="lngProgramID"></param>
        /// <param name="strPropertyName"></param>
        /// <returns>String containing the result of the custom function call.</returns>
        public static string GetCustomProperty(long lngProgramID, string strPropertyName)
        {
            Cache globalCache = Utilities.GetCache();
            string strKeyName = lngProgramID + strPropertyName;
            string strReturnValue = null;
            string strCachedReturnValue = null;

            if (globalCache != null)
            {
                strCachedReturnValue = (string)globalCache[strKeyName];
            }
            if (strCachedReturnValue != null)
            {
                strReturnValue = strCachedReturnValue;
            }

            if (strReturnValue == null)
            {
                string strConfigPath = GetConfigFileLocation(lngProgramID);
                XmlDocument xmlDoc = GetConfigFile(lngProgramID);
                XmlNode xmlNodePropertyName = null;

                if (xmlDoc != null && xmlDoc.DocumentElement != null)
                    xmlNodePropertyName = xmlDoc.DocumentElement.SelectSingleNode(strPropertyName);

                if (xmlNodePropertyName != null)
                {
                    strReturnValue = xmlNodePropertyName.InnerText;

                    if (globalCache != null)
                    {
                        string strFilePath = Utilities.FindFilePath(strConfigPath);
                        if (strFilePath.Length > 0)
                        {
                            CacheDependency fileDependency = new CacheDependency(strFilePath);

                            globalCache.Insert(strKeyName, strReturnValue, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                                TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                        }
                    }
                }
                else
                {
                    throw (new Exception("Missing " + strPropertyName + " Configuration Node."));
                }
            }
            return strReturnValue;
        }

        /// <summary>
        /// Retrieves a configuration property for a given program, resolving all context levels.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strConfiguration">A string indicating which configuration to retrieve.</param>
        /// <param name="ignoreNotFound">Indicates whether an exception should be thrown if the specified configuration is not found.</param>
        /// <param name="strTestName">Indicates which test configuration to use.</param>
        /// <param name="strFormName">Indicates which form configuration to use.</param>
        /// <param name="strPlatform">Indicates which platform configuration to use.</param>
        /// <returns>String containing the configuration value.</returns>
        public static string GetProgramConfiguration(long lngProgramId, string strConfiguration, bool ignoreNotFound, string strTestName, string strFormName, string strPlatform)
        {
            Cache globalCache = Utilities.GetCache();

            string strWorkingProgram = lngProgramId.ToString() + "_";
            string strWorkingTestName = string.Empty;
            string strWorkingKeyName = string.Empty;
            string strReturnValue = null;
            string strPlatformTag = "";


            if (!string.IsNullOrEmpty(strPlatform))
            {
                strPlatformTag = "_" + strPlatform.ToUpperInvariant();
            }

            // Note there is no platform dependent default for program-level configurations
            strWorkingKeyName = strWorkingProgram + strPlatformTag + strConfiguration + "_VELTADOR";
            if (!string.IsNullOrEmpty(strTestName))
            {
                strWorkingTestName = strWorkingProgram + strTestName + "_";
                strWorkingKeyName = strWorkingTestName + strPlatformTag + strConfiguration + "_VELTADOR";
                if (!string.IsNullOrEmpty(strFormName) && !string.IsNullOrEmpty(strWorkingTestName))
                {
                    strWorkingKeyName = strWorkingTestName + strFormName + "_" + strPlatformTag + strConfiguration + "_VELTADOR";
                }
            }

            // Get the requested configuration from the cache
            if (globalCache != null && string.IsNullOrEmpty(strReturnValue) && !string.IsNullOrEmpty(strWorkingKeyName))
            {
                strReturnValue = (string)globalCache[strWorkingKeyName];
            }

            // If we don't have the configuration in the cache
            if (strReturnValue == null)
            {
                CacheDependency fileDependency;

                // Get the path to the configuration file
                string strConfigPath = Utilities.FindFilePath(GetConfigFileLocation(lngProgramId));

                // Get the xml config file.
                XmlDocument xConfigXmlDocument = GetConfigFile(lngProgramId, ignoreNotFound);

                XmlNode nodeConfiguration = null;

                // Validate the xml file
                if (xConfigXmlDocument != null && xConfigXmlDocument.DocumentElement != null)
                {
                    // Get our node
                    nodeConfiguration = xConfigXmlDocument.DocumentElement.SelectSingleNode("VELTADOR");
                }

                if (nodeConfiguration != null)
                {
                    // Attempt to extract a configuration 
                    
                    XmlNode nodeConfigurationNode = null;

                    if (!string.IsNullOrEmpty(strTestName))
                    {
                        // A TestName is specified, so we are looking at a potential override
                        if (!string.IsNullOrEmpty(strFormName))
                        {
                            // A FormName is also specified, so check if we have an override for this specific form
                            if(!string.IsNullOrEmpty(strPlatform))
                            {
                                nodeConfigurationNode = nodeConfiguration.SelectSingleNode("Tests/Test[@Name='" + strTestName + "' or contains(concat(',', @Names, ','), '," + strTestName + ",')]/Forms/Form[@Name='" + strFormName + "' or contains(concat(',', @Names, ','), '," + strFormName + ",')]/" + strConfiguration + "[@Platform='" + strPlatform + "' or contains(concat(',', @Platforms, ','), '," + strPlatform + ",')]");
                            }
                            if(nodeConfigurationNode == null)
                            {
                                nodeConfigurationNode = nodeConfiguration.SelectSingleNode("Tests/Test[@Name='" + strTestName + "' or contains(concat(',', @Names, ','), '," + strTestName + ",')]/Forms/Form[@Name='" + strFormName + "' or contains(concat(',', @Names, ','), '," + strFormName + ",')]/" + strConfiguration + "[not(@Platform)]");
                            }
                        }
                        if (nodeConfigurationNode == null)
                        {
                            // Either no FormName was specified, or we didn't find a specific match for the formname
                            // Now check if we have an override at the test-level
                            if(!string.IsNullOrEmpty(strPlatform))
                            {
                                nodeConfigurationNode = nodeConfiguration.SelectSingleNode("Tests/Test[@Name='" + strTestName + "' or contains(concat(',', @Names, ','), '," + strTestName + ",')]/" + strConfiguration + "[@Platform='" + strPlatform + "' or contains(concat(',', @Platforms, ','), '," + strPlatform + ",')]");
                            }
                            if(nodeConfigurationNode == null)
                            {
                                nodeConfigurationNode = nodeConfiguration.SelectSingleNode("Tests/Test[@Name='" + strTestName + "' or contains(concat(',', @Names, ','), '," + strTestName + ",')]/" + strConfiguration + "[not(@Platform)]");
                            }
                        }
                    }

                    if (nodeConfigurationNode == null)
                    {
                        // No overrides was found - look for the default (test-level or program-level) configuration
                        if(!string.IsNullOrEmpty(strPlatform))
                        {
                            // Attempt to retrieve the platform-specific configuration
                            nodeConfigurationNode = nodeConfiguration.SelectSingleNode(strConfiguration + "[@Platform='" + strPlatform + "']");
                        }
                        if(nodeConfigurationNode == null)
                        {
                            // No platform-specific configuration was specified so attempt to retrieve the default configuration
                            nodeConfigurationNode = nodeConfiguration.SelectSingleNode(strConfiguration + "[not(@Platform)]");
                        }
                        if(nodeConfigurationNode == null)
                        {
                            // If configuration could not be found by platform at all, try configuration that was not platform-dependent
                            nodeConfigurationNode = nodeConfiguration.SelectSingleNode(strConfiguration);
                        }
                    }

                    if (nodeConfigurationNode != null)
                    {
                        string strFoundValue = nodeConfigurationNode.InnerText;
                        
                        // Insert this configuration into the cache            
						
                        if (globalCache != null && !string.IsNullOrEmpty(strWorkingKeyName))
                        {
                            // Setup a cache dependency
							if (strConfigPath.Length > 0)
							{
								fileDependency = new CacheDependency(new string[] {strConfigPath, GetAssemblyLocation()});
							} 
							else 
							{
								fileDependency = new CacheDependency(new string[] {GetAssemblyLocation()});
							}

                            if (globalCache != null)
                            {
                                globalCache.Insert(strWorkingKeyName, strFoundValue, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                                    TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                            }
                        }
                        strReturnValue = strFoundValue;
                    }
                    else if (ignoreNotFound)
                    {
                        // Insert this configuration into the cache            
						
                        if (globalCache != null && !string.IsNullOrEmpty(strWorkingKeyName))
                        {
                            // Setup a cache dependency
                            if (strConfigPath.Length > 0)
                            {
                                fileDependency = new CacheDependency(new string[] { strConfigPath, GetAssemblyLocation() });
                            }
                            else
                            {
                                fileDependency = new CacheDependency(new string[] { GetAssemblyLocation() });
                            }

                            if (globalCache != null)
                            {
                                globalCache.Insert(strWorkingKeyName, string.Empty, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                                    TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                            }
                        }                      
                    }
                    else
                    {
                        throw (new Exception("Missing " + strConfiguration + " Configuration Node."));
                    }
                }
                else if (ignoreNotFound)
                {
                    // Insert this configuration into the cache            
                    if (globalCache != null && !string.IsNullOrEmpty(strWorkingKeyName))
                    {
                        // Setup a cache dependency
                        if (strConfigPath.Length > 0)
                        {
                            fileDependency = new CacheDependency(new string[] { strConfigPath, GetAssemblyLocation() });
                        }
                        else
                        {
                            fileDependency = new CacheDependency(new string[] { GetAssemblyLocation() });
                        }

                        if (globalCache != null)
                        {
                            globalCache.Insert(strWorkingKeyName, string.Empty, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                                TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                        }
                    }
                }
                else
                {
                    throw(new Exception("Missing VELTADOR Configuration Node."));
                }
            }

            if (!string.IsNullOrEmpty(strReturnValue))
            {
                return strReturnValue;
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Retrieves a configuration property for a given program, resolving all context levels.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strConfiguration">A string indicating which configuration to retrieve.</param>
        /// <param name="ignoreNotFound">Indicates whether an exception should be thrown if the specified configuration is not found.</param>
        /// <returns>String containing the configuration value.</returns>
        public static string GetProgramConfiguration(long lngProgramId, string strConfiguration, bool ignoreNotFound)
        {
            return GetProgramConfiguration(lngProgramId, strConfiguration, ignoreNotFound, null, null, null);
        }

        /// <summary>
        /// Retrieves a configuration property for a given program, resolving all context levels.
        /// </summary>
        /// <param name="lngProgramId">The programid to use.</param>
        /// <param name="strConfiguration">A string indicating which configuration to retrieve.</param>
        /// <returns>String containing the configuration value.</returns>
        public static string GetProgramConfiguration(long lngProgramId, string strConfiguration)
        {
            return GetProgramConfiguration(lngProgramId, strConfiguration, false);
        }

        /// <summary>
        /// Retrieves a configuration property for a given program, resolving all context levels.
        /// </summary>
        /// <param name="strConfiguration">A string indicating which configuration to retrieve.</param>
        /// <returns>String containing the configuration value.</returns>
        public static string GetProgramConfiguration(string strConfiguration)
        {
            return GetProgramConfiguration(ProgramConfiguration.GetDefaultProgramID(), strConfiguration);
        }

        /// <summary>
        /// Retrieves a configuration property from the Creditcard section for a given program from the cache
        /// </summary>
		/// <param name="strConfiguration">A string indicating which configuration to retrieve.</param>
        /// <returns>String containing the configuration value.</returns>
        public static string GetCreditCardConfiguration(string strConfiguration)
        {
            Cache globalCache = Utilities.GetCache();
            string strConfigPath = null;
            string strProgramId;         // Holds the entity id
            string strWorkingProgram;    // Holds concatenated entityid and underscore
            string strWorkingKeyName;    // Holds concatenated entityid, underscore, new property, and _CC
			string strReturnValue = null; // This is the variable that will get returned
			// First check if the property is already in the cache matching that exact path (fastest method)
            strProgramId = GetDefaultProgramID().ToString();
            strWorkingProgram = strProgramId + "_";

            strWorkingKeyName = strWorkingProgram + strConfiguration + "_CC";


            string strCachedReturnValue = null;
            if (globalCache != null)
            {
                strCachedReturnValue = (string)globalCache[strWorkingKeyName];
            }
            if (strCachedReturnValue != null)
            {
                strReturnValue = strCachedReturnValue;
            }

            // if we did not find anything in the cache then get the config file and cache it
            if (strReturnValue == null || strReturnValue == string.Empty)
            {
                strConfigPath = GetConfigFileLocation(Convert.ToInt64(strProgramId));
                // Get the config file.
                XmlDocument xSteConfigXmlDocument = GetConfigFile(Convert.ToInt64(strProgramId));

                // Now get the node that contains our configuration
                XmlNode nodeSteConfigDataNode = null;

                if (xSteConfigXmlDocument != null && xSteConfigXmlDocument.DocumentElement != null)
                    nodeSteConfigDataNode = xSteConfigXmlDocument.DocumentElement.SelectSingleNode("CreditCard");

                if (nodeSteConfigDataNode != null)
                {
                 

                    strReturnValue = nodeSteConfigDataNode.SelectSingleNode(strConfiguration).InnerText;

                    if (globalCache != null)
                    {
                        string strFilePath = Utilities.FindFilePath(strConfigPath);
                        foreach (XmlNode f in nodeSteConfigDataNode.ChildNodes)
                        {
                            if (strFilePath.Length > 0)
                            {
                                CacheDependency fileDependency = new CacheDependency(strFilePath);
                                globalCache.Insert(strWorkingProgram + f.Name + "_CC", f.InnerText, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                                    TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                            }
                        }
                    }
                }
                else
                {
                    throw (new Exception("Missing Credit Card Configuration Node."));
                }
            }

            return strReturnValue;
        }
        
		/// <summary>
		/// Retrieves a program configuration for a given program context.
		/// </summary>
		/// <returns>String containing the root program location.</returns>
		public static string GetProgram()
		{
			return GetProgram(GetDefaultProgramID(),TemplateConfiguration.EnumFrameworkContext.Program);
		}
		
		/// <summary>
		/// Retrieves a program configuration for a given program context.
		/// </summary>
		/// <param name="programId">The programid to use.</param>
		/// <returns>String containing the root program location.</returns>
		public static string GetProgram(long programId)
		{
			return GetProgram(programId,TemplateConfiguration.EnumFrameworkContext.Program);
		}
		
		/// <summary>
		/// Retrieves a configuration property for a given program context.
		/// </summary>
		/// <param name="contextId">The context id to use.</param>
		/// <param name="context">The context level to retrieve.</param>
		/// <returns>String containing the result of the call.</returns>
		public static string GetProgram(long contextId, TemplateConfiguration.EnumFrameworkContext context)
		{
			Cache globalCache = Utilities.GetCache();
			
			string strWorkingProgram = contextId.ToString() + "_";
			if (context == TemplateConfiguration.EnumFrameworkContext.Channel)
				strWorkingProgram = strWorkingProgram + "ChannelPath";
			else
				strWorkingProgram = strWorkingProgram + "ProgramPath";
			
			string strReturnValue = null;
			string strCachedReturnValue = null;

			// First check the cache
			if(globalCache != null)
			{
				strCachedReturnValue = (string)globalCache[strWorkingProgram];
			}
			if(strCachedReturnValue != null)
			{
				strReturnValue = strCachedReturnValue;
			}
		
			if(string.IsNullOrEmpty(strReturnValue))
			{
				// Get the path to the configuration file
				string strConfigPath = GetConfigFileLocation(contextId, context);
				// Get the config file.
				XmlDocument xConfigXmlDocument = GetConfigFile(contextId, context);
			
				// Now get the node that contains our configuration
				XmlNode nodeConfigDataNode = null;
			
				// Take a look at what we got back
				if(xConfigXmlDocument != null && xConfigXmlDocument.DocumentElement != null)
					nodeConfigDataNode = xConfigXmlDocument.DocumentElement.SelectSingleNode("Program");
			
				// Is this our node?
				if(nodeConfigDataNode != null)
				{
					// Get our configuration
					strReturnValue = nodeConfigDataNode.InnerText;
				
					// Save this value in the cache
					if(globalCache != null)
					{
                        string strFilePath = Utilities.FindFilePath(strConfigPath);
                        if (strFilePath.Length > 0)
						{
							CacheDependency fileDependency = new CacheDependency(strFilePath);				
							globalCache.Insert(strWorkingProgram, nodeConfigDataNode.InnerText, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                            TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
						}
					}
				}
				else
				{
					throw(new Exception("Missing Program Configuration Node."));
				}
			}
			
			return strReturnValue;
		}

		#endregion
        #endregion

		#region Private Methods
		/// <summary>
		/// This method will return a SqlConnection string for a program's database, built from the credentials
		/// stored in the BRIDATOR database directory.
		/// </summary>
		/// <param name="securityLevel">The type of database credentials to use</param>
		/// <returns>SqlConnectionString for the program database.</returns>
        public static string GetConnectionString(EnumSecurityLevel securityLevel)
        {
            return GetConnectionString(ProgramConfiguration.GetDefaultProgramID(), securityLevel);
        }

        /// <summary>
        /// This method will return a SqlConnection string for a program's database, built from the credentials
        /// stored in the BRIDATOR database directory.
        /// </summary>
        /// <returns>SqlConnectionString for the program database.</returns>
        public static string GetConnectionString(long lngProgramID, EnumSecurityLevel securityLevel)
        {
            SqlDataReader reader = null;
			SqlConnection connection = null;
			string strReturn = null;
            
            try
            {
				// Get a handle to the cache
				Cache globalCache = Utilities.GetCache();
				// Compose our full cache key
				string strKeyName = lngProgramID.ToString() + "_ConnectionString_" + securityLevel.ToString();
					
				// This will be a check if it's a Cache hit
				string strCachedConnectionString = null;
				// Do we need to check the cache?
				if(globalCache != null) 
					strCachedConnectionString = (string)globalCache[strKeyName];

				// Check the cache
				if(strCachedConnectionString != null)
				{
					strReturn = strCachedConnectionString;
					StringBuilder sbConnectionString = new StringBuilder(strReturn);
                    sbConnectionString.Replace("uid=", "UID=");
                    sbConnectionString.Replace("pwd=", "PWD=");
                    sbConnectionString.Replace("server=", "SERVER=");
                    sbConnectionString.Replace("database=", "DATABASE=");

                    strReturn = sbConnectionString.ToString();
				}

				if(strReturn == null || strReturn == string.Empty)
				{
					// Build application-level connection string
					string strConnectionString = Utilities.GetMainConnectionString();

					// Query for our security credentials					
					string strSQLQuery = "select Server, DatabaseName, UID, Password from dbo.ProgramDatabaseAccess with (nolock) where SecurityLevel = @SecurityLevel and ProgramID = @ProgramID";

					// Build the connection
					connection = new SqlConnection(strConnectionString);
					// Open the connection
					connection.Open();

					// Build the query
					SqlCommand command = new SqlCommand(strSQLQuery, connection);
					command.Parameters.AddWithValue("@SecurityLevel", securityLevel.GetHashCode());
					command.Parameters.AddWithValue("@ProgramID", lngProgramID);
					// Execute the query
					reader = command.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
					string strWorkingConnectionString = string.Empty;
					// Loop through the result
					while (reader.Read())
					{
						// Get our values
						string strWorkingServer = Utilities.DecryptWithALP(reader.GetValue(0).ToString());
						string strWorkingDatabase = Utilities.DecryptWithALP(reader.GetValue(1).ToString());
						string strWorkingUID = Utilities.DecryptWithALP(reader.GetValue(2).ToString());
						string strWorkingPWD = Utilities.DecryptWithALP(reader.GetValue(3).ToString());
						
						// We either have a new connectionst ring or we're overwriting with our exact match
						strWorkingConnectionString = BuildConnectionString(strWorkingUID, strWorkingPWD, strWorkingDatabase, strWorkingServer);
						// Save it to the cache
						if(globalCache != null)
						{
							globalCache.Insert(strKeyName, strWorkingConnectionString, null, System.Web.Caching.Cache.NoAbsoluteExpiration,
								TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
						}
					}

					//close the reader
					reader.Close();

					strReturn = strWorkingConnectionString;
				}
            }
            catch(Exception ex)
            {
                throw new Exception("An error occurred in GetConnectionString() ", ex);
            }
            finally
            {
                if(reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
                if (connection != null)
				{
					connection.Close();
					connection.Dispose();
				}
            }
			return strReturn;
		}

        /// <summary>
        /// This method will return a SqlConnection string for the database of a channel's program, built from
        /// the credentials stored in the BRIDATOR database directory.
        /// </summary>
        /// <returns>SqlConnectionString for the program database.</returns>
        public static string GetChannelConnectionString(long channelId, EnumSecurityLevel securityLevel)
        {
            SqlDataReader reader = null;
            SqlConnection connection = null;
            string strReturn = null;
            long lngProgramID = 0;

            try
            {
                // Get a handle to the cache
                Cache globalCache = Utilities.GetCache();
                // Compose our full cache key
                string strKeyName = channelId.ToString() + "_ChannelConnectionString_" + securityLevel.ToString();

                // This will be a check if it's a Cache hit
                string strCachedConnectionString = null;
                // Do we need to check the cache?
                if (globalCache != null)
                    strCachedConnectionString = (string)globalCache[strKeyName];

                // Check the cache
                if (strCachedConnectionString != null)
                {
                    strReturn = strCachedConnectionString;
                    StringBuilder sbConnectionString = new StringBuilder(strReturn);
                    sbConnectionString.Replace("uid=", "UID=");
                    sbConnectionString.Replace("pwd=", "PWD=");
                    sbConnectionString.Replace("server=", "SERVER=");
                    sbConnectionString.Replace("database=", "DATABASE=");

                    strReturn = sbConnectionString.ToString();
                }

                if (strReturn == null || strReturn == string.Empty)
                {
                    // Build application-level connection string
                    string strConnectionString = Utilities.GetMainConnectionString();

                    //Query for our channel
                    string strSQLQuery = "select programid from dbo.Programs with (nolock) where channelid = @ChannelID";

                    // Build the connection
                    connection = new SqlConnection(strConnectionString);
                    // Open the connection
                    connection.Open();

                    // Build the query
                    SqlCommand command = new SqlCommand(strSQLQuery, connection);
                    command.Parameters.AddWithValue("@ChannelID", channelId);
                    // Execute the query
                    reader = command.ExecuteReader(System.Data.CommandBehavior.CloseConnection);

                    // Read the first program
                    if (reader.HasRows)
                    {
                        if (reader.Read())
                        {
                            lngProgramID = reader.GetInt64(0);
                        }
                    }
                    else
                    {
                        throw new Exception("Channel has no programs");
                    }

                    //close the reader
                    reader.Close();

                    string strWorkingConnectionString = GetConnectionString(lngProgramID, securityLevel);
                    // Save it to the cache
                    if (globalCache != null)
                    {
                        globalCache.Insert(strKeyName, strWorkingConnectionString, null, System.Web.Caching.Cache.NoAbsoluteExpiration,
                            TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                    }

                    strReturn = strWorkingConnectionString;
                }
            }
            catch (Exception ex)
            {
                throw new Exception("An error occurred in GetChannelConnectionString() ", ex);
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
                if (connection != null)
                {
                    connection.Close();
                    connection.Dispose();
                }
            }
            return strReturn;
        }

        /// <summary>
        /// Used to get the default program id from the query string or cookie.
        /// </summary>
        /// <returns></returns>
        internal static long GetDefaultProgramID()
        {
            if (HttpContext.Current != null && HttpContext.Current.Request != null)
            {
                if (HttpContext.Current.Request.Cookies["programid"] != null)
                    return Convert.ToInt64(HttpContext.Current.Request.Cookies["programid"].Value);
                else if (!string.IsNullOrEmpty(HttpContext.Current.Request.QueryString["programid"]))
                    return Convert.ToInt64(HttpContext.Current.Request.QueryString["programid"]);
            }
            return 0;
        }

        /// <summary>
        /// Builds a connection string from the given credentials.
        /// </summary>
        /// <returns>Connection string for the given database.</returns>
        private static string BuildConnectionString(string uid, string pwd, string db, string server)
        {
            StringBuilder output = new StringBuilder(BRIDATOR_CONNECTION_TEMPLATE);
            output.Replace("{@UID}", uid);
            output.Replace("{@PWD}", pwd);
            output.Replace("{@SERVER}", server);
            output.Replace("{@DB}", db);
            return output.ToString();
        }

        internal static XmlDocument GetConfigFile(long programId)
        {
            return GetConfigFile(programId, false);
        }

        internal static XmlDocument GetConfigFile(long programId, bool ignoreNotFound)
        {
            return GetConfigFile(programId, ignoreNotFound, TemplateConfiguration.EnumFrameworkContext.Program);
        }

        internal static XmlDocument GetConfigFile(long contextId, TemplateConfiguration.EnumFrameworkContext context)
        {
            return GetConfigFile(contextId, false, context);
        }

		/// <summary>
		/// Gets the config file xml for a given context.  
		/// </summary>
		/// <param name="contextId">The program or channel id to use.</param>
		/// <param name="ignoreNotFound">Indicates whether an exception should be thrown if the file is not found.</param>
		/// <param name="context">Flags whether this is for a program or channel.</param>
		/// <returns>XmlDocument containing the context file.</returns>
        internal static XmlDocument GetConfigFile(long contextId, bool ignoreNotFound, TemplateConfiguration.EnumFrameworkContext context)
        {
			string strConfigPath = GetConfigFileLocation(contextId, context);
            // Get a handle to the application cache
            Cache globalCache = Utilities.GetCache();
            string strFilePath = Utilities.FindFilePath(strConfigPath);
			// The ID we use is the context id (program, channel id, etc) + the type of context
			string strDependencyFileName = contextId.ToString() + "_" + context.ToString() + "_ProgramConfigXml_VELTADOR";
            // Retrieve the configuration from the cache
            XmlDocument objReadXml = null;
            if (globalCache != null)
            {
                objReadXml = (XmlDocument)globalCache[strDependencyFileName];
            }

            // If it wasn't in the cache, retrieve from the filesystem and insert it into the cache
            if (objReadXml == null )
            {
                objReadXml = new XmlDocument();
                if (Utilities.FindFilePath(strConfigPath) != string.Empty)
                {
                    objReadXml.Load(strConfigPath);
                }
                else if (!ignoreNotFound)
                {
                    throw (new Exception("Configuration file not found - " + strConfigPath));
                }

                // Create a cachedependency and insert it into the cache
                if (globalCache != null)
                {
                    CacheDependency fileDependency = null;
					if (strFilePath.Length > 0) 
					{
						fileDependency = new CacheDependency(new string[] {strFilePath, GetAssemblyLocation()});
					}
					else 
					{
						fileDependency = new CacheDependency(new string[] {GetAssemblyLocation()});
					}
                    if (globalCache != null)
                    {
                        globalCache.Insert(strDependencyFileName, objReadXml, fileDependency, System.Web.Caching.Cache.NoAbsoluteExpiration,
                        TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                    }
                }
            }
            return objReadXml;
        }

        internal static string GetConfigFileLocation(long lngProgramID)
        {
            return GetConfigFileLocation(lngProgramID, TemplateConfiguration.EnumFrameworkContext.Program);
        }

        /// <summary>
        /// Returns an appropriate program configuration location based on the provided arguments.
        /// Only channels and programs are supported (this method cannot be called with client as an argument)
        /// Examples: 
        /// .\Program Configuration\channelconfiguration_6.inc
        /// .\Program Configuration\configuration_5.inc
        /// </summary>
        /// <param name="contextId">The id of the channel or program, as specified by the context.</param>
        /// <param name="context">The context level to perform the operation for. Channel or program.</param>
        /// <returns>A string, containing the relative directory as derived from the provided channelId or programId.</returns>
        internal static string GetConfigFileLocation(long contextId, TemplateConfiguration.EnumFrameworkContext context)
        {
            string strReturn = null;

            strReturn = ProgramConfiguration.PROGRAM_CONFIGURATION_PATH + Path.DirectorySeparatorChar;
            if (context == TemplateConfiguration.EnumFrameworkContext.Channel)
                strReturn += "channel";

            strReturn += "configuration_" + contextId.ToString() + ".inc";

            return strReturn;
        }

        #endregion
	}
}
