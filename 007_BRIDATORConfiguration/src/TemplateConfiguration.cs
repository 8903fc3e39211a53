/*
 * Builds HTML and email template text for a program or channel by reading its XML configuration,
 * loading the named template files and splicing component files or literal values into their
 * placeholder variables. Each public getter follows the same path: look up a string key in the
 * ASP.NET cache, and on a miss locate the config, load the main file, apply each Component,
 * replace %program% and %webpath%, add an HTML comment with the build time, then cache the result.
 * Cache entries depend on the files they were built from, so editing one of those files evicts the
 * entry. When Utilities.GetCache returns null, every method still builds and returns the text but
 * stores nothing. The page getters nest the framework template, so a framework file must contain
 * the %page% marker for the page body to land in it.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.Caching;

namespace BRIDATOR.Configuration
{
	/// <summary>
	/// Stateless apart from the lazily set template root, so every member is static and can be
	/// called from any request.
	/// </summary>
	public class TemplateConfiguration
	{
        /// <summary>
        /// Says whether a context id is a program id or a channel id; it is passed on to
        /// ProgramConfiguration to find the right config file or program name and also splits the
        /// language cache keys.
        /// </summary>
        public enum EnumFrameworkContext { Program, Channel };
        /// <summary>
        /// The shopping value selects the templates_shopping root; every other value selects
        /// templates_practice. For email, CandidateEmail picks the candidate file and every other
        /// value picks the purchaser file.
        /// </summary>
        public enum EnumTemplateType { ShoppingTemplate, PracticeTemplate, CandidateEmail, PurchaserEmail }

        /// <summary>
        /// Guards the first assignment of templatePath in GetTemplateRoot.
        /// </summary>
        private static object lockObject = new object();
        /// <summary>
        /// Stays null until GetTemplateRoot first runs, then holds the root for the life of the
        /// AppDomain, so a changed app setting only takes effect after a restart.
        /// </summary>
        private static string templatePath = null;

        #region Error Page
        /// <summary>
        /// Reads the shared practice error page, with no program-specific lookup and no placeholder
        /// replacement.
        /// </summary>
        public static string GetErrorPage()
        {
            Cache cache = Utilities.GetCache();
            string cacheKey = "ErrorPageTemplate";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                // The cached string already ends with its build-time comment; a second comment
                // naming the key is added so a page served from cache can be told apart from a
                // fresh build.
                return cachedTemplate + "<!-- Cached Message (" + cacheKey + ") Template -->";
            }

            // Fixed path under the site root, for example SITE_ROOT_DIR +
            // \templates_practice\errorpage.inc.
            string strPageTemplateFile = Utilities.SITE_ROOT_DIR + "\\templates_practice\\" + "errorpage.inc";

            StringBuilder objErrorPage = new StringBuilder();

            // FindFilePath returning an empty string is treated throughout as "file not found".
            if (Utilities.FindFilePath(strPageTemplateFile) == string.Empty)
                throw new Exception("Error page template file not found - " + strPageTemplateFile);
            else
                objErrorPage.Append(Utilities.LoadFile(strPageTemplateFile));

            // The build time is added before caching, so it is stored with the entry and shows
            // when the cached copy was made on every later hit.
            DateTime objStart = DateTime.Now;
            objErrorPage.Append("<!--");
            objErrorPage.Append(objStart.ToString());
            objErrorPage.Append("-->");

            //Cache Created Template
            if (cache != null)
            {
                // The entry is evicted when errorpage.inc changes, or when it goes unread for the
                // sliding interval, since there is no absolute expiry.
                CacheDependency dependencies = new CacheDependency(Utilities.FindFilePath(strPageTemplateFile));
                cache.Insert(cacheKey, objErrorPage.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
            }

            return objErrorPage.ToString();
        }
        #endregion

        #region Message Template
		/// <summary>
		/// Uses the default program id, so the cache key and config are those of the default
		/// program.
		/// </summary>
		public static string GetMessageTemplate(string strFrameworkType)
		{
            return GetMessageTemplate(ProgramConfiguration.GetDefaultProgramID(), strFrameworkType);
		}

		/// <summary>
		/// Loads the Message element whose Type attribute equals strFrameworkType, then fills its
		/// components. Throws if the config file, the Filename attribute, the message file or any
		/// component file is missing.
		/// </summary>
		public static string GetMessageTemplate(long lngProgramID, string strFrameworkType)
		{
            Cache cache = Utilities.GetCache();
            // Example: program 42 with type "Main" gives key "42_Main_MessageTemplate", so each
            // program and type pair is cached separately.
            string cacheKey = lngProgramID.ToString() + "_" + strFrameworkType + "_MessageTemplate";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached Message (" + strFrameworkType + ") Template -->";
            }



            // The one-argument overload resolves the config file for a program id, as opposed to
            // the context-aware overload used by the framework and page getters.
            string strConfigFile = ProgramConfiguration.GetConfigFileLocation(lngProgramID);
            
            XmlDocument xmlConfigFile = new XmlDocument();

			if (Utilities.FindFilePath(strConfigFile) != string.Empty) 
			{
				xmlConfigFile.Load(strConfigFile);
			}
			else
				throw new Exception("Configuration file not found - " + strConfigFile);


			StringBuilder objMessageTemplate = new StringBuilder();

            // The Program element's text is the program folder name used for every template path
            // and for the %program% replacement.
            string strProgram = xmlConfigFile.DocumentElement.SelectSingleNode("Program").InnerText;

            // Selects the Filename attribute node directly, so nodTemplate being null means either
            // no matching Message element or one without a Filename.
            XmlNode nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Message[@Type='" + strFrameworkType + "']/@Filename");

			if (nodTemplate != null)
			{
                // Message and component files both resolve under the program's own template
                // folder, root + separator + program + separator.
                string strFrameworkDir = GetProgramTemplateLocation(strProgram); 

                string strFrameworkFile = strFrameworkDir + nodTemplate.InnerText;

                if (Utilities.FindFilePath(strFrameworkFile) == string.Empty)
                    throw new Exception("Message template file not found - " + strFrameworkFile);

                objMessageTemplate.Append(Utilities.LoadFile(strFrameworkFile));

				// Re-selects the Message element itself, since the earlier node was its attribute
				// and Components are its children.
				nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Message[@Type='" + strFrameworkType + "']");
				if (nodTemplate != null)
				{
					XmlNodeList nodList = nodTemplate.SelectNodes("Component");

					string strComponentFile = string.Empty;
					
					// Components are applied in document order, so a component file inserted
					// earlier can contain a variable that a later component replaces.
					for (int i=0; i<nodList.Count; i++)
						if (!LoadComponentTemplate(objMessageTemplate, nodList[i], ref strComponentFile, strProgram))
							throw new Exception("Message component file not found - " + strComponentFile);
				}

                // Runs after all components are inserted, so %program% inside component files is
                // also replaced; %webpath% is removed entirely.
                objMessageTemplate.Replace("%program%", strProgram);
                objMessageTemplate.Replace("%webpath%", "");

                DateTime objStart = DateTime.Now;
				objMessageTemplate.Append("<!--");
				objMessageTemplate.Append(objStart.ToString());
				objMessageTemplate.Append("-->");

                //Cache Created Template
                if (cache != null)
                {
                    // Only the config and the main message file are dependencies here; an edited
                    // component file does not evict this entry.
                    string[] cacheFiles = { Utilities.FindFilePath(strConfigFile), Utilities.FindFilePath(strFrameworkFile) };

                    CacheDependency dependencies = new CacheDependency(cacheFiles);
                    cache.Insert(cacheKey, objMessageTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }

				return objMessageTemplate.ToString();
			}
			else
				throw new Exception("Message template file info not found in configuration file");
		}
        #endregion

        #region Framework Template

        /// <summary>
        /// Uses the default program id as the context and program context.
        /// </summary>
        public static string GetFrameworkTemplate(string strFrameworkType)
		{
            return GetFrameworkTemplate(ProgramConfiguration.GetDefaultProgramID(), strFrameworkType);
		}

		/// <summary>
		/// Drops the resolved framework file path, which only the page builder needs.
		/// </summary>
		public static string GetFrameworkTemplate(long lngProgramID, string strFrameworkType)
		{
            string frameworkFile = string.Empty;
            return GetFrameworkTemplate(lngProgramID, strFrameworkType, ref frameworkFile, EnumFrameworkContext.Program);
		}

        /// <summary>
        /// Builds the Framework element's template for a program or channel and reports the main
        /// framework file path through strFrameworkFile, which the page builder adds to its own
        /// cache dependencies. On a cache hit the ref value is left as the caller passed it.
        /// </summary>
        private static string GetFrameworkTemplate(long contextId, string strFrameworkType, ref string strFrameworkFile, EnumFrameworkContext context)
        {
            Cache cache = Utilities.GetCache();
            // Example: context 7 with type "Shop" gives "7_Shop_Template"; program and channel
            // contexts with the same id share this key.
            string cacheKey = contextId.ToString() + "_" + strFrameworkType + "_Template";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached (" + strFrameworkType + ") Framework Template -->";
            }



            // The context picks which kind of id contextId is when locating the config file.
            string strConfigFile = ProgramConfiguration.GetConfigFileLocation(contextId, context);

            XmlDocument xmlConfigFile = new XmlDocument();

            if (Utilities.FindFilePath(strConfigFile) != string.Empty)
            {
                xmlConfigFile.Load(strConfigFile);
            }
            else
                throw new Exception("Configuration file not found - " + strConfigFile);


            StringBuilder objFrameworkTemplate = new StringBuilder();

            string strProgram = xmlConfigFile.DocumentElement.SelectSingleNode("Program").InnerText;

            // Throws later with "file info not found" when the Framework element for this type is
            // missing or has no Filename.
            XmlNode nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Framework[@Type='" + strFrameworkType + "']/@Filename");

            if (nodTemplate != null)
            {
                // The path is stored into the ref parameter before the existence check, so the
                // caller sees it even when this method throws.
                strFrameworkFile = GetProgramTemplateLocation(strProgram) + nodTemplate.InnerText;

                if (Utilities.FindFilePath(strFrameworkFile) == string.Empty)
                    throw new Exception("Framework template file not found - " + strFrameworkFile);

                objFrameworkTemplate.Append(Utilities.LoadFile(strFrameworkFile));

                // Absolute selection from the document element, equivalent to taking the Component
                // children of the matching Framework element.
                XmlNodeList nodList = xmlConfigFile.DocumentElement.SelectNodes("Framework[@Type='" + strFrameworkType + "']/Component");

                // Slots 0 and 1 are reserved for the config file and framework file; each
                // component path fills one slot from index 2. Example: three components give an
                // array of five.
                string[] cacheFiles = new string[2 + nodList.Count];

                string strComponentFile = string.Empty;

                for (int i = 0; i < nodList.Count; i++)
                {
                    if (!LoadComponentTemplate(objFrameworkTemplate, nodList[i], ref strComponentFile, strProgram))
                        throw new Exception("Framework component file not found - " + strComponentFile);

                    // Component paths are stored as built, without FindFilePath, unlike the first
                    // two slots.
                    cacheFiles[i + 2] = strComponentFile;
                }

                // Placeholder replacement follows component insertion so %program% inside
                // components is covered.
                objFrameworkTemplate.Replace("%program%", strProgram);
                objFrameworkTemplate.Replace("%webpath%", "");

                DateTime objStart = DateTime.Now;
                objFrameworkTemplate.Append("<!--");
                objFrameworkTemplate.Append(objStart.ToString());
                objFrameworkTemplate.Append("-->");

                //Cache Created Template
                if (cache != null)
                {
                    // The two reserved slots are filled only here, once caching is known to be
                    // available.
                    cacheFiles[0] = Utilities.FindFilePath(strConfigFile);
                    cacheFiles[1] = Utilities.FindFilePath(strFrameworkFile);

                    CacheDependency dependencies = new CacheDependency(cacheFiles);
                    cache.Insert(cacheKey, objFrameworkTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }
            }
            else
                throw new Exception("Framework template file info not found in configuration file");

            return objFrameworkTemplate.ToString();
        }
        #endregion

        #region Page Template
        /// <summary>
        /// Builds a page-only template from the shopping or practice root without any framework or
        /// program config. A non-empty version is first checked against the version subfolders of
        /// that root.
        /// </summary>
        public static string GetCacheTemplate(string strPageTemplateName, string strVersion, EnumTemplateType templateType)
        {
            string templateName = strPageTemplateName;

            // An empty or null version skips the version lookup and uses the plain page name.
            if (!string.IsNullOrEmpty(strVersion))
            {
                strVersion = GetVersion(strVersion, templateType);
                templateName = strVersion + "\\" + strPageTemplateName;
            }

            Cache cache = Utilities.GetCache();
            // The key is the page name with any version prefix, for example
            // "v2\checkout_Template"; it carries no program id.
            string cacheKey = templateName + "_Template";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached (" + templateName + ") Template -->";
            }



            // Starts as the bare %page% marker so LoadPageTemplate's replace turns the builder
            // into exactly the page file's text.
            StringBuilder objCacheTemplate = new StringBuilder("%page%");

            string strPageTemplateFile = string.Empty;
            // LoadPageTemplate fills the ref path even when the file is missing, so the message
            // names the path that was tried.
            if (!LoadPageTemplate(objCacheTemplate, templateType, templateName, ref strPageTemplateFile))
                throw new Exception("Page template file not found - " + strPageTemplateFile);

            DateTime objStart = DateTime.Now;
            objCacheTemplate.Append("<!--");
            objCacheTemplate.Append(objStart.ToString());
            objCacheTemplate.Append("-->");

            //Cache Created Template
            if (cache != null)
            {
                // The page file path is passed as built; the other getters wrap their paths in
                // FindFilePath.
                CacheDependency dependencies = new CacheDependency(strPageTemplateFile);
                cache.Insert(cacheKey, objCacheTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
            }

            return objCacheTemplate.ToString();
        }

		/// <summary>
		/// Default program, program context and no version.
		/// </summary>
		public static string GetCacheTemplate(string strPageTemplateName, EnumTemplateType templateType, string strFrameworkType)
		{
            return GetCacheTemplate(ProgramConfiguration.GetDefaultProgramID(), strPageTemplateName, templateType, strFrameworkType, EnumFrameworkContext.Program);
		}

        public static string GetCacheTemplate(long lngProgramId, string strPageTemplateName, EnumTemplateType templateType, string strFrameworkType)
        {
            return GetCacheTemplate(lngProgramId, strPageTemplateName, templateType, strFrameworkType, EnumFrameworkContext.Program);
        }

        /// <summary>
        /// Forwards with an empty version, so no version lookup runs.
        /// </summary>
        public static string GetCacheTemplate(long contextId, string strPageTemplateName, EnumTemplateType templateType, string strFrameworkType, EnumFrameworkContext context)
        {
            return GetCacheTemplate(contextId, string.Empty, strPageTemplateName, templateType, strFrameworkType, context);
        }

		/// <summary>
		/// Builds a full page: the framework template for strFrameworkType, the page file placed at
		/// its %page% marker, then the Page element's components from the config. A non-empty
		/// version prefixes the page file path with a version folder, while the config Page lookup
		/// still uses the unversioned name.
		/// </summary>
		public static string GetCacheTemplate(long contextId, string strVersion, string strPageTemplateName, EnumTemplateType templateType, string strFrameworkType, EnumFrameworkContext context)
		{
            string templateName = strPageTemplateName;

            if (!string.IsNullOrEmpty(strVersion))
            {
                strVersion = GetVersion(strVersion, templateType);
                templateName = strVersion + "\\" + strPageTemplateName;
            }

            Cache cache = Utilities.GetCache();
            // Example: context 42, page "cart", type "Main" gives "42_cart_Main_Template"; with
            // version "v2" it becomes "42_v2\cart_Main_Template".
            string cacheKey = contextId.ToString() + "_" + templateName + "_";

            cacheKey += strFrameworkType + "_Template";

            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached (" + templateName + ") Template -->";
            }



            string strConfigFile = ProgramConfiguration.GetConfigFileLocation(contextId, context);

			XmlDocument xmlConfigFile = new XmlDocument();

			if (Utilities.FindFilePath(strConfigFile) != string.Empty) 
			{
				xmlConfigFile.Load(strConfigFile);
			}
			else
				throw new Exception("Configuration file not found - " + strConfigFile);


			StringBuilder objCacheTemplate = new StringBuilder();
            
            string strProgram = xmlConfigFile.DocumentElement.SelectSingleNode("Program").InnerText;
            
			string strFrameworkFile = string.Empty;
            
			// Goes through the framework cache, so a cached framework string arrives with its
			// build comment and a cached marker, and strFrameworkFile stays empty on that path.
			string strFramework = GetFrameworkTemplate(contextId, strFrameworkType, ref strFrameworkFile, context);
            if (!string.IsNullOrEmpty(strFramework))
			{
				objCacheTemplate.Append(strFramework);
			}

			string strPageTemplateFile = string.Empty;
			// The page body replaces %page% inside the framework text; if the framework has no
			// %page% marker the page text is not inserted, yet the call still succeeds.
			if (!LoadPageTemplate(objCacheTemplate, templateType, templateName, ref strPageTemplateFile))
				throw new Exception("Page template file not found - " + strPageTemplateFile);

			// The config is matched on the unversioned page name, so all versions of a page share
			// one set of components.
			XmlNode nodPageTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Page[@Name='" + strPageTemplateName + "']");
			if (nodPageTemplate != null)
			{
				XmlNodeList nodList = nodPageTemplate.SelectNodes("Component");

				string strComponentFile = string.Empty;
					
				for (int i=0; i<nodList.Count; i++)
					if (!LoadComponentTemplate(objCacheTemplate, nodList[i], ref strComponentFile, strProgram))
						throw new Exception("Page component file not found - " + strComponentFile);
			}

			// Runs last, after framework, page and component text are all in place, so the
			// placeholders are replaced in every part.
			objCacheTemplate.Replace("%program%", strProgram);
			objCacheTemplate.Replace("%webpath%", "");

			DateTime objStart = DateTime.Now;
			objCacheTemplate.Append("<!--");
			objCacheTemplate.Append(objStart.ToString());
			objCacheTemplate.Append("-->");

			//Cache Created Template
			if (cache != null)
			{
                // The framework file is added as a dependency only when its path is known, which
                // is the case when the framework was built fresh rather than read from cache.
                string[] cacheFiles;

                if (strFrameworkFile != null && strFrameworkFile.Length > 0)
                {
                    cacheFiles = new string[3];
                    cacheFiles[0] = Utilities.FindFilePath(strConfigFile);
                    cacheFiles[1] = Utilities.FindFilePath(strPageTemplateFile);
                    cacheFiles[2] = Utilities.FindFilePath(strFrameworkFile);
                }
                else
                {
                    cacheFiles = new string[2];
                    cacheFiles[0] = Utilities.FindFilePath(strConfigFile);
                    cacheFiles[1] = Utilities.FindFilePath(strPageTemplateFile);
                }

                CacheDependency dependencies = new CacheDependency(cacheFiles);
                cache.Insert(cacheKey, objCacheTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
			}

			return objCacheTemplate.ToString();
		}

        /// <summary>
        /// Returns the version unchanged when a subfolder of that name exists under the shopping or
        /// practice root, otherwise an empty string. The subfolder list is cached per root and
        /// evicted when the root directory changes.
        /// </summary>
        private static string GetVersion(string strVersion, EnumTemplateType templateType)
        {
            string strCacheKey = string.Empty;
            string strRootDirectory = string.Empty;

            Cache cache = Utilities.GetCache();
            List<string> supportedVersions = null;

            if (templateType == EnumTemplateType.ShoppingTemplate)
            {
                strCacheKey = "templates_shopping_versions";
                strRootDirectory = Utilities.SITE_ROOT_DIR + "\\templates_shopping\\";
            }
            else
            {
                strCacheKey = "templates_practice_versions";
                strRootDirectory = Utilities.SITE_ROOT_DIR + "\\templates_practice\\";
            }
            
            if (cache != null)
            {
                supportedVersions = (List<string>)cache[strCacheKey];
            }

            if (supportedVersions == null)
            {
                // Directory.GetDirectories returns full paths, so the list holds entries like
                // SITE_ROOT_DIR\templates_shopping\v2 rather than bare names.
                supportedVersions = new List<string>(Directory.GetDirectories(strRootDirectory));
                if (cache != null)
                {
                    CacheDependency dependencies = new CacheDependency(strRootDirectory);
                    cache.Insert(strCacheKey, supportedVersions, dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }
            }

            // Rebuilds the full path to compare with those entries. Example: version "v2" for a
            // shopping template is found only when SITE_ROOT_DIR\templates_shopping\v2 exists; the
            // comparison is case-sensitive.
            if (supportedVersions.Contains(strRootDirectory + strVersion))
                return strVersion;
            else
                return string.Empty;
        }
        #endregion

        #region Custom Template Support
        /// <summary>
        /// Builds a Custom element's template by name for a program or channel, filling its
        /// components, and caches it against the config file only.
        /// </summary>
        public static string GetCustomTemplate(long contextId, string strPageTemplateName, EnumFrameworkContext context)
        {
            Cache cache = Utilities.GetCache();
            // Example: context 42 and name "promo" give "42_promo_Template".
            string cacheKey = contextId.ToString() + "_" + strPageTemplateName + "_Template";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached (" + strPageTemplateName + ") Custom Template -->";
            }


            string strConfigFile = ProgramConfiguration.GetConfigFileLocation(contextId, context);

            XmlDocument xmlConfigFile = new XmlDocument();

            if (Utilities.FindFilePath(strConfigFile) != string.Empty)
            {
                xmlConfigFile.Load(strConfigFile);
            }
            else
                throw new Exception("Configuration file not found - " + strConfigFile);


            StringBuilder objCustomTemplate = new StringBuilder();

            string strProgram = xmlConfigFile.DocumentElement.SelectSingleNode("Program").InnerText;

            // When no Custom element with this name and a Filename exists, the builder stays empty
            // and only the replacements and build comment are applied, with no exception.
            XmlNode nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Custom[@Name='" + strPageTemplateName + "']/@Filename");

            if (nodTemplate != null)
            {
                string strCustomFile = GetProgramTemplateLocation(strProgram) + nodTemplate.InnerText;

                if (Utilities.FindFilePath(strCustomFile) == string.Empty)
                    throw new Exception("Custom template file not found - " + strCustomFile);

                objCustomTemplate.Append(Utilities.LoadFile(strCustomFile));


                XmlNodeList nodList = xmlConfigFile.DocumentElement.SelectNodes("Custom[@Name='" + strPageTemplateName + "']/Component");

                string strComponentFile = string.Empty;

                for (int i = 0; i < nodList.Count; i++)
                    if (!LoadComponentTemplate(objCustomTemplate, nodList[i], ref strComponentFile, strProgram))
                        throw new Exception("Page component file not found - " + strComponentFile);
            }

            objCustomTemplate.Replace("%program%", strProgram);
            objCustomTemplate.Replace("%webpath%", "");

            DateTime objStart = DateTime.Now;
            objCustomTemplate.Append("<!--");
            objCustomTemplate.Append(objStart.ToString());
            objCustomTemplate.Append("-->");

            //Cache Created Template
            if (cache != null)
            {
                // Only the config file is a dependency; edits to the custom or component files do
                // not evict the entry.
                CacheDependency dependencies = new CacheDependency(Utilities.FindFilePath(strConfigFile));
                cache.Insert(cacheKey, objCustomTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
            }

            return objCustomTemplate.ToString();
        }
        #endregion

        #region Email Template
        /// <summary>
        /// No language folder: the file is read from the program folder itself.
        /// </summary>
        public static string GetEmailTemplate(long lngProgramID, EnumTemplateType templateType)
		{
            return GetEmailTemplate(lngProgramID, templateType, string.Empty);
		}

        /// <summary>
        /// Loads the candidate or purchaser email file from a language subfolder of the program's
        /// template folder. No build comment is added, so cached and fresh text are identical.
        /// </summary>
        public static string GetEmailTemplate(long lngProgramID, EnumTemplateType templateType, string strLanguage)
        {
            Cache cache = Utilities.GetCache();
            string cacheKey = lngProgramID.ToString() + "_" + templateType + "_Template";

            // Cache emails for each supported language.
            cacheKey = cacheKey + "_" + strLanguage;
            
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                // Returned unchanged, with no cached marker, since markup comments would end up in
                // the email body.
                return cachedTemplate;
            }
            
            
            StringBuilder objEmailTemplate = new StringBuilder();

            
            // The program comes from lngProgramID, the same id used in the cache key.
            string strProgram = ProgramConfiguration.GetProgram(lngProgramID);

            string fileName = "";
            // Only two files exist; every template type other than CandidateEmail, including the
            // shopping and practice values, selects the purchaser email.
            if (templateType == EnumTemplateType.CandidateEmail)
            {
                fileName = "sc_candidate_email.inc";
            }
            else
            {
                fileName = "sc_purchaser_email.inc";
            }


            // Example: program "demo" and language "fr" give the program folder + fr + separator +
            // sc_candidate_email.inc.
            string strTemplateFile = GetProgramTemplateLocation(strProgram) + strLanguage + Path.DirectorySeparatorChar + fileName;
            
            if (Utilities.FindFilePath(strTemplateFile) == string.Empty)
                throw new Exception("Email template file not found - " + strTemplateFile);

            objEmailTemplate.Append(Utilities.LoadFile(strTemplateFile));

            objEmailTemplate.Replace("%program%", strProgram);
            objEmailTemplate.Replace("%webpath%", "");

            string strConfigFile = Utilities.FindFilePath(strTemplateFile);

            //Cache Created Template
            if (cache != null)
            {
                CacheDependency dependencies = new CacheDependency(strConfigFile);
                cache.Insert(cacheKey, objEmailTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
            }

            return objEmailTemplate.ToString();
        }
        #endregion

        #region Login Template
        public static string GetLoginTemplate(string strFrameworkType)
		{
            return GetLoginTemplate(ProgramConfiguration.GetDefaultProgramID(), strFrameworkType);
		}

		/// <summary>
		/// Same flow as the message builder but reads the Login element whose Type matches
		/// strFrameworkType.
		/// </summary>
		public static string GetLoginTemplate(long lngProgramID, string strFrameworkType)
		{
            Cache cache = Utilities.GetCache();
            // The key holds both program id and framework type, so each pairing is cached on its
            // own.
            string cacheKey = lngProgramID.ToString() + "_" + strFrameworkType + "_LoginTemplate";
            string cachedTemplate = null;

            if (cache != null)
            {
                cachedTemplate = (string)cache[cacheKey];
            }

            //Return Cached Template
            if (cachedTemplate != null)
            {
                return cachedTemplate + "<!-- Cached (" + strFrameworkType + ") Login Template -->";
            }



            string strConfigFile = ProgramConfiguration.GetConfigFileLocation(lngProgramID);

			XmlDocument xmlConfigFile = new XmlDocument();

            if (Utilities.FindFilePath(strConfigFile) != string.Empty)
			{
				xmlConfigFile.Load(strConfigFile);
			}
			else
				throw new Exception("Configuration file not found - " + strConfigFile);


			StringBuilder objLoginTemplate = new StringBuilder();

			string strProgram = xmlConfigFile.DocumentElement.SelectSingleNode("Program").InnerText;

			// Null when no Login element has this Type or when it lacks a Filename, which leads to
			// the exception below.
			XmlNode nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Login[@Type='" + strFrameworkType + "']/@Filename");

			if (nodTemplate != null)
			{
				string strFrameworkFile = GetProgramTemplateLocation(strProgram) + nodTemplate.InnerText;

				if (Utilities.FindFilePath(strFrameworkFile) == string.Empty)
					throw new Exception("Login template file not found - " + strFrameworkFile);

				objLoginTemplate.Append(Utilities.LoadFile(strFrameworkFile));

				// Re-selected as the element so its Component children can be read.
				nodTemplate = xmlConfigFile.DocumentElement.SelectSingleNode("Login[@Type='" + strFrameworkType + "']");
				if (nodTemplate != null)
				{
					XmlNodeList nodList = nodTemplate.SelectNodes("Component");

					string strComponentFile = string.Empty;
					
					for (int i=0; i<nodList.Count; i++)
						if (!LoadComponentTemplate(objLoginTemplate, nodList[i], ref strComponentFile, strProgram))
							throw new Exception("Login component file not found - " + strComponentFile);
				}

				objLoginTemplate.Replace("%program%", strProgram);
				objLoginTemplate.Replace("%webpath%", "");

                DateTime objStart = DateTime.Now;
                objLoginTemplate.Append("<!--");
                objLoginTemplate.Append(objStart.ToString());
                objLoginTemplate.Append("-->");

                //Cache Created Template
                if (cache != null)
                {
                    string[] cacheFiles = { Utilities.FindFilePath(strConfigFile), Utilities.FindFilePath(strFrameworkFile) };

                    CacheDependency dependencies = new CacheDependency(cacheFiles);
                    cache.Insert(cacheKey, objLoginTemplate.ToString(), dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }

				return objLoginTemplate.ToString();
			}
			else
				throw new Exception("Login template file info not found in configuration file");
        }
        #endregion

        #region Language Support

        /// <summary>
        /// Program-context alias of GetSupportedLanguages.
        /// </summary>
        public static ArrayList GetProgramLanguages(long lngProgramid)
        {
            return GetSupportedLanguages(lngProgramid, EnumFrameworkContext.Program);
        }

        public static ArrayList GetSupportedLanguages(long contextId)
        {
            return GetSupportedLanguages(contextId, EnumFrameworkContext.Program);
        }

        /// <summary>
        /// Lists the language codes for a program or channel as the names of the subfolders of its
        /// template folder, cached per context id and kind.
        /// </summary>
        public static ArrayList GetSupportedLanguages(long contextId, EnumFrameworkContext context)
        {
            Cache cache = Utilities.GetCache();
            ArrayList supportedLanguages = null;
            // Example: id 5 in channel context gives "5_ChannelLanguages", and in program context
            // "5_ProgramLanguages", so the two never mix.
            string cacheKey = contextId.ToString() + "_";

            if (context == EnumFrameworkContext.Channel)
                cacheKey += "ChannelLanguages";
            else
                cacheKey += "ProgramLanguages";

            if (cache != null)
            {
                supportedLanguages = (ArrayList)cache[cacheKey];
            }

            if (supportedLanguages == null)
            {
                supportedLanguages = new ArrayList();
                // Throws if the program's template folder does not exist; an existing folder with
                // no subfolders yields an empty list.
                DirectoryInfo diTemplateDir = new DirectoryInfo(GetProgramTemplateLocation(ProgramConfiguration.GetProgram(contextId, context)));
                DirectoryInfo[] diLanguageDirs = diTemplateDir.GetDirectories();
                string[] languageDirs = new string[diLanguageDirs.Length];
                for (int i = 0; i < diLanguageDirs.Length; i++)
                {
                    supportedLanguages.Add(diLanguageDirs[i].Name);
                    languageDirs[i] = diLanguageDirs[i].FullName;
                }

                if (cache != null)
                {
                    // Each language folder's full path is a dependency, so changing any of them
                    // evicts the list.
                    CacheDependency dependencies = new CacheDependency(languageDirs);
                    cache.Insert(cacheKey, supportedLanguages, dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }
            }

            return supportedLanguages;
        }

        /// <summary>
        /// Reads one message's text for a language from the shared messages.xml under the shopping
        /// or practice root.
        /// </summary>
        public static string GetLanguageMessage(long lngMessageid, string strLanguage, EnumTemplateType templateType)
        {
            Cache cache = Utilities.GetCache();
            string strMessage = "";
          
            // Example: message 12, language "en", shopping gives
            // "12_en_ShoppingTemplate_LanguageMessage".
            string cacheKey = lngMessageid.ToString() + "_" + strLanguage + "_" + templateType.ToString() + "_" + "LanguageMessage";
            string cachedMessage = null;

            if (cache != null)
            {
                cachedMessage = (string)cache[cacheKey];
            }
            
            //Return Cached Template
            if (cachedMessage != null)
            {
                strMessage = cachedMessage;
            }

            // An empty string found in the cache counts as a miss, so an empty message text is
            // read from disk on every call.
            if (string.IsNullOrEmpty(strMessage))
            {
                string configFileName = null;

                if (templateType == EnumTemplateType.ShoppingTemplate)
                {
                    configFileName = Utilities.SITE_ROOT_DIR + "\\templates_shopping\\messages.xml";
                }
                else
                {
                    configFileName = Utilities.SITE_ROOT_DIR + "\\templates_practice\\messages.xml";
                }


                XmlDocument xmlConfigFile = new XmlDocument();

                if (Utilities.FindFilePath(configFileName) != string.Empty)
                {
                    xmlConfigFile.Load(configFileName);
                }
                else
                    throw new Exception("Messages file not found - " + configFileName);

                // Matches a Message whose MessageId child equals the number, then its MessageText
                // with the language attribute. Example: id 12 and "en" give //Message[MessageId =
                // 12]/MessageText[@lang='en'].
                string queryString = "//Message[MessageId = " + lngMessageid + "]/MessageText[@lang='" + strLanguage + "']";


                // InnerXml keeps any markup inside MessageText rather than flattening it to plain
                // text.
                strMessage = xmlConfigFile.DocumentElement.SelectSingleNode(queryString).InnerXml;


                //Cache Created Template
                if (cache != null)
                {
                    CacheDependency dependencies = new CacheDependency(configFileName);
                    cache.Insert(cacheKey, strMessage, dependencies, Cache.NoAbsoluteExpiration, TimeSpan.FromMilliseconds(Utilities.SlidingExpirationMilliseconds));
                }
            }

            return strMessage;
        }

        /// <summary>
        /// Uses the current program from ProgramConfiguration.
        /// </summary>
        public static string GetProgramTemplatePath()
        {
            return GetProgramTemplateLocation(ProgramConfiguration.GetProgram());
        }

        public static string GetProgramTemplatePath(long lngProgramid)
        {
            return GetProgramTemplateLocation(ProgramConfiguration.GetProgram(lngProgramid));
        }

        /// <summary>
        /// Appends the language code to the program folder path, with no check that the folder
        /// exists.
        /// </summary>
        public static string GetProgramTemplatePath(long lngProgramid, string strLanguageCode)
        {
            string strProgramTemplatePath;

            strProgramTemplatePath = GetProgramTemplateLocation(ProgramConfiguration.GetProgram(lngProgramid));

            strProgramTemplatePath = strProgramTemplatePath + Path.DirectorySeparatorChar + strLanguageCode;

            return strProgramTemplatePath;
        }

        #endregion Language Support

		#region shared functions

        /// <summary>
        /// Builds the page file path from the root for the template type and returns false when the
        /// file is missing. On success the page text replaces every %page% marker in the builder;
        /// the ref path is set either way.
        /// </summary>
        private static bool LoadPageTemplate(StringBuilder objTemplateFile, EnumTemplateType templateType, string strPageTemplateName, ref string strPageTemplateFile)
		{

            if (templateType == EnumTemplateType.ShoppingTemplate)
            {
                strPageTemplateFile = Utilities.SITE_ROOT_DIR + "\\templates_shopping\\" + strPageTemplateName + ".inc";
            }
            else
            {
                strPageTemplateFile = Utilities.SITE_ROOT_DIR + "\\templates_practice\\" + strPageTemplateName + ".inc";
            }

            // Nothing is changed in the builder when the file is missing.
            if (Utilities.FindFilePath(strPageTemplateFile) != string.Empty)
			{
				// Replaces every occurrence, so a framework with two %page% markers gets two
				// copies of the page.
				objTemplateFile.Replace("%page%", Utilities.LoadFile(strPageTemplateFile));
				return true;
			}
			else
				return false;
		}

		/// <summary>
		/// Applies one Component element: with a Filename attribute it loads that file from the
		/// program folder and puts its text in place of every occurrence of the Variable attribute;
		/// otherwise it puts the Value attribute there. Returns false only when the named file is
		/// missing, and reports the path through strComponentFile.
		/// </summary>
		private static bool LoadComponentTemplate(StringBuilder objTemplateFile, XmlNode objComponentNode, ref string strComponentFile, string strProgram)
		{
			XmlElement objComponent = (XmlElement)objComponentNode;

			string strVariable = objComponent.GetAttribute("Variable");
			// Checks the attribute node rather than its value, because GetAttribute returns an
			// empty string for both a missing and an empty attribute.
			if (objComponent.GetAttributeNode("Filename") != null)
			{
				strComponentFile = GetProgramTemplateLocation(strProgram) + objComponent.GetAttribute("Filename");

				if (Utilities.FindFilePath(strComponentFile) != string.Empty)
				{
					// The Variable string is matched literally, for example "%menu%", and every
					// occurrence in the built text so far is replaced.
					objTemplateFile.Replace(strVariable, Utilities.LoadFile(strComponentFile));

					return true;
				}
				else
					return false;
			}
			else
			{
				if (objComponent != null)
					objTemplateFile.Replace(strVariable, objComponent.GetAttribute("Value"));

				return true;
			}
		}

        /// <summary>
        /// Resolves the template root once, from the TEMPLATE_ROOT_PATH app setting when present,
        /// otherwise from the site root plus "programs" and a separator.
        /// </summary>
        private static string GetTemplateRoot()
        {
            // The outer check skips the lock once the root is set; the inner check stops a second
            // thread that waited on the lock from assigning it again.
            if (templatePath == null)
            {
                lock (lockObject)
                {
                    if (templatePath == null)
                    {
                        // The setting's value is used as given, with no separator added or
                        // trimmed.
                        if (ConfigurationManager.AppSettings["TEMPLATE_ROOT_PATH"] != null)
                        {
                            templatePath = ConfigurationManager.AppSettings["TEMPLATE_ROOT_PATH"];
                        }
                        else
                        {
                            templatePath = Utilities.SITE_ROOT_DIR + "programs" + Path.DirectorySeparatorChar;
                        }
                    }
                }
            }

            return templatePath;
        }


        /// <summary>
        /// Example: with root R and program "demo", returns R + separator + demo + separator, so
        /// callers append file names directly.
        /// </summary>
        private static string GetProgramTemplateLocation(string strProgram)
        {
            return GetTemplateRoot() + Path.DirectorySeparatorChar + strProgram + Path.DirectorySeparatorChar;
        }
		#endregion shared functions

	}
}
