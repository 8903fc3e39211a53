using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Windows.Forms;
using System.Xml;
using CefSharp;
using VELTADOR;
using VELTADOR.Storage;
using BRIDATOR.Configuration;
using Microsoft.Win32;
using Newtonsoft.Json;
using OBVOTIX;
using OBVOTIX.LoggingManager;

namespace OBVOTIX.ITS
{
/// <summary>
/// Class ITSSchemeHandlerFactory.
/// </summary>
/// <seealso cref="CefSharp.ISchemeHandlerFactory" />
internal class ITSSchemeHandlerFactory : ISchemeHandlerFactory
{
	/// <summary>
	/// The scheme name
	/// </summary>
	public const string SchemeName = "http";
	/// <summary>
	/// The _args
	/// </summary>
	private string[] _args;
	/// <summary>
	/// The resource culture
	/// </summary>
	private CultureInfo resourceCulture = CultureInfo.CurrentCulture;
	/// <summary>
	/// The domain
	/// </summary>
	public const string Domain = "itslocal";

	/// <summary>
	/// The veltador SQS
	/// </summary>
	private SecureQueryString veltadorSQS = new SecureQueryString();

	/// <summary>
	/// Initializes a new instance of the <see cref="ITSSchemeHandlerFactory" /> class.
	/// </summary>
	/// <param name="args">The arguments.</param>
	public ITSSchemeHandlerFactory(string[] args)
	{
		_args = args;
	}

	/// <summary>
	/// Creates the specified browser.
	/// </summary>
	/// <param name="browser">The browser.</param>
	/// <param name="frame">The frame.</param>
	/// <param name="schemeName">Name of the scheme.</param>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	public IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request)
	{
		IResourceHandler retVal;
		Uri url = new Uri(request.Url);
		String path = url.AbsolutePath;
		try
		{
			// any request with a .aspx is to our server code, all other requests are for our HTML assets
			if (path.IndexOf(".aspx", StringComparison.OrdinalIgnoreCase) >= 0)
			{
				if (path.Equals("/VELTADORMedia.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORMediaPage(request);
				else if (path.Equals("/VELTADOR.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORPage(request);
				else if (path.Equals("/VELTADORTranslations.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORTranslationsPage(request);
				else if (path.Equals("/VELTADORStart.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORStartPage(request);
				else if (path.Equals("/VELTADORUpdateError.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORUpdateError(request);
				else if (path.Equals("/VELTADORComment.aspx", StringComparison.OrdinalIgnoreCase))
					retVal = VELTADORCommentPage(request);
				else
					retVal = null;
			}
			else // all other requests (not .aspx) are for HTML files
			{
				// parse the request from html request style to resource name style
				string name = path.Substring(1).Replace("/", "_").Replace(".", "_").Replace("-", "_");

				// determine the content-type because CefSharp figures it out wrong (could have used a mapping table...)
				string extension = System.IO.Path.GetExtension(path);

				// find the resource
				Object resource = global::OBVOTIX.ITS.Properties.Resources.ResourceManager.GetObject(name, resourceCulture);
				// Resources are either strings or byte arrays. A name with no resource makes
				// GetObject return null, so GetType throws and the catch below answers with the
				// error page.
				if (resource.GetType().Name.Equals("String", StringComparison.Ordinal))
					retVal = ResourceHandler.FromString((string)resource, null, true, ResourceHandler.GetMimeType(extension));
				else
					retVal = ResourceHandler.FromByteArray((byte[])resource, ResourceHandler.GetMimeType(extension));
			}
		}
		catch (Exception ex)
		{
			// log the exception and make the data the exception string
			Engine.LogError(String.Format("Navigation: {0}", ex.ToString()));
			// The exception text is URI-encoded and decoded in the page. Quotes or markup in it
			// therefore cannot break out of the onload attribute before external.HandleError
			// receives it.
			StringBuilder stringData = new StringBuilder("<html><body onload=\"external.HandleError(decodeURIComponent('");
			stringData.Append(PublicUtility.JavascriptEncodeURIComponent(ex.ToString()));
			stringData.Append("'));\"></body></html>");
			retVal = ResourceHandler.FromString(stringData.ToString(), null, true, "text/html");
		}

		return retVal;
	}

	/// <summary>
	/// Parses the multivalue header.
	/// </summary>
	/// <param name="s">The s.</param>
	/// <returns>System.String[].</returns>
	private static string[] ParseMultivalueHeader(String s)
	{
		int l = 0;
		if (s != null)
		{
			l = s.Length;
		}
		if (l == 0)
		{
			return null;
		}

		ArrayList list = new ArrayList();
		int i = 0;

		while (i < l)
		{
			// Splits on commas and skips a single space after each comma. For example, "en-US,
			// en;q=0.8" gives ["en-US", "en;q=0.8"]. Null or empty input returns null. A trailing
			// comma adds no empty entry, but ",," does.
			int j = s.IndexOf(',', i);

			if (j < 0)
			{
				j = l;
			}

			list.Add(s.Substring(i, j - i));

			i = j + 1;

			if (i < l && s[i] == ' ')
			{
				i += 1;
			}
		}

		int n = list.Count;

		if (n == 0)
		{
			return null;
		}

		string[] values = new string[n];
		list.CopyTo(0, values, 0, n);
		return values;
	}

	//
	//	GetLanguageVariables
	//		
	// build javascript for translation strings
	//
	/// <summary>
	/// Gets the language variables.
	/// </summary>
	/// <param name="languageList">The language list.</param>
	/// <param name="name">The name.</param>
	/// <param name="type">The type.</param>
	/// <param name="custom">The custom.</param>
	/// <param name="programId">The program identifier.</param>
	/// <returns>System.String.</returns>
	private string GetLanguageVariables(string languageList, string name, string type, long custom, long programId)
	{
		StringBuilder stringData = new StringBuilder();
		StringBuilder nameList = new StringBuilder();
		StringBuilder xpath = new StringBuilder();
		XmlDocument doc = new XmlDocument();
		Dictionary<string, int> priorityList = new Dictionary<string, int>();
		Dictionary<string, TranslationData> translations = new Dictionary<string, TranslationData>();

		// load list of language codes, and get the priority while we're at it
		string[] languageCodes = languageList.Split(",".ToCharArray());
		int priority = 0;
		foreach (string item in languageCodes)
		{
			++priority;
			priorityList.Add(item, priority);
		}

		// load translations, and process all names unless only a certain name was request., or a certain type was requested
		doc.LoadXml((string)global::OBVOTIX.ITS.Properties.Resources.ResourceManager.GetObject("Translations_xml", resourceCulture));
		// With no name, every translationname id is used, optionally limited to one type. With a
		// name, only that name is used and the type filter is ignored.
		if (String.IsNullOrEmpty(name))
		{
			XmlNodeList nameNodes = doc.DocumentElement.SelectNodes("translationname");
			foreach (XmlElement child in nameNodes)
			{
				if (!String.IsNullOrEmpty(type) && !type.Equals(child.GetAttribute("type"), StringComparison.Ordinal))
					continue;
				string thisName = child.GetAttribute("id");
				if (!String.IsNullOrEmpty(thisName))
				{
					if (nameList.Length > 0)
						nameList.Append(",");
					nameList.Append(thisName);
				}
			}
		}
		else
			nameList.Append(name);

		// build the query to get translations of interest; names and languages are matched below
		string nameMatch = "," + nameList.ToString() + ",";
		string languageMatch = "," + languageList + ",";
		xpath.Append("translation[(not(@custom) or @custom=0");
		// A translation tagged with a custom or program id is selected only when that same id is
		// requested. Untagged entries and entries tagged 0 are always candidates.
		if (custom != 0)
		{
			xpath.Append(" or @custom=");
			xpath.Append(custom);
		}
		xpath.Append(") and (not(@programid) or @programid=0");
		if (programId != 0)
		{
			xpath.Append(" or @programid=");
			xpath.Append(programId);
		}
		xpath.Append(")]");

		// loop through the matching translations
		foreach (XmlElement element in doc.DocumentElement.SelectNodes(xpath.ToString()))
		{
			// The language attribute must appear in languageList. That guarantees the priorityList
			// lookups below find a key.
			if (nameMatch.IndexOf("," + element.GetAttribute("id") + ",", StringComparison.Ordinal) < 0 ||
				languageMatch.IndexOf("," + element.GetAttribute("language") + ",", StringComparison.Ordinal) < 0)
				continue;
			string translationName = element.GetAttribute("id");
			TranslationData thisData = null;

			// if we've seen a translation for this name, see if we should override it
			if (translations.ContainsKey(translationName))
			{
				int thisPriority = priorityList[element.GetAttribute("language")];
				long thisCustom = 0;
				long thisProgramID = 0;
				if (!long.TryParse(element.GetAttribute("custom"), out thisCustom))
					thisCustom = 0;
				if (!long.TryParse(element.GetAttribute("programid"), out thisProgramID))
					thisProgramID = 0;

				thisData = translations[translationName];
				// When one name has several candidates, the preferred language wins first. On a
				// tie in language, a higher programid wins, and then a higher custom value.
				if (thisPriority < thisData.priority ||
					(thisPriority == thisData.priority &&
						(thisProgramID > thisData.programId ||
							(thisProgramID == thisData.programId && thisCustom > thisData.custom))))
				{
					thisData.priority = thisPriority;
					thisData.custom = thisCustom;
					thisData.programId = thisProgramID;
					thisData.translation = element.GetAttribute("translation");
				}
			}
			else // if we haven't seen this translation before, add it now
			{
				thisData = new TranslationData();
				long thisCustom = 0;
				long thisProgramID = 0;
				thisData.name = translationName;
				thisData.priority = priorityList[element.GetAttribute("language")];
				if (!long.TryParse(element.GetAttribute("custom"), out thisCustom))
					thisCustom = 0;
				if (!long.TryParse(element.GetAttribute("programid"), out thisProgramID))
					thisProgramID = 0;
				thisData.custom = thisCustom;
				thisData.programId = thisProgramID;
				thisData.translation = element.GetAttribute("translation");
				translations.Add(translationName, thisData);
			}
		}

		// now build the output script
		foreach (TranslationData translation in translations.Values)
		{
			// The name is written as a JavaScript identifier without encoding. Only the
			// translation text is URI-encoded, so names must be valid identifiers.
			stringData.Append("var ");
			stringData.Append(translation.name);
			stringData.Append(" = decodeURIComponent(\"");
			stringData.Append(PublicUtility.JavascriptEncodeURIComponent(translation.translation));
			stringData.Append("\");\r\n");
		}

		return stringData.ToString();
	}

	/// <summary>
	/// Applies the javascript tooltips.
	/// </summary>
	/// <param name="htmlPage">The HTML page.</param>
	/// <param name="useFunction">if set to <c>true</c> [use function].</param>
	/// <returns>System.String.</returns>
	private string ApplyJavascriptTooltips(string htmlPage, bool useFunction)
	{
		// The insertion point is taken from the original page, before anything is added. The text
		// is inserted just before "</head". A page without a head is returned unchanged.
		int headEnd = htmlPage.IndexOf("</head", StringComparison.OrdinalIgnoreCase);
		StringBuilder buffer = new StringBuilder();

		// add scripts as necessary
		if (htmlPage.IndexOf("jquery-3.4.1.min.js") == -1)
			buffer.Append("\r\n<script src=\"scripts/jquery-3.4.1.min.js\"></script>");
		if (htmlPage.IndexOf("jquery-migrate-3.0.1.min.js") == -1)
			buffer.Append("\r\n<script src=\"scripts/jquery-migrate-3.0.1.min.js\"></script>");

		// add css and scripts as necessary
		if (htmlPage.IndexOf("jquery-ui.min.css") == -1)
			buffer.Append("\r\n<link rel=\"stylesheet\" href=\"styles/jquery-ui.min.css\" />");
		if (htmlPage.IndexOf("jquery-ui.min.js") == -1)
			buffer.Append("\r\n<script src=\"scripts/jquery-ui.min.js\"></script>\r\n");

		// add the call to apply tooltips
		buffer.Append("\r\n<script>$(document).ready(function(){$(document).tooltip();});</script>\r\n");

		// insert it in our html
		if (headEnd >= 0 && buffer.Length > 0)
			return htmlPage.Insert(headEnd, buffer.ToString());
		else
			return htmlPage;
	}

	/// <summary>
	/// ITDs the start page.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORStartPage(IRequest request)
	{
		Uri url = new Uri(request.Url);
		IResourceHandler retVal = null;
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		string strUserAgent = request.Headers["User-Agent"];
		string urid = nvc["SE"];
		string svc = nvc["SVC"];
		string localCacheUrl = String.Empty;
		string localServerId = String.Empty;
		long localServerIdNum = 0;
		string cmdType = "START";
		string programId = nvc["ProgramID"];
		string supportPath = String.Empty;

		// Engine.programId is only replaced when ProgramID is numeric. Otherwise the earlier value
		// stays, and a value of 0 skips the whole start below.
		if (PublicUtility.IsStringNumeric(programId))
			Engine.programId = Convert.ToInt64(programId);

		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;

		// create options xml
		StringBuilder sbOptions = new StringBuilder("<?xml version='1.0'?><DeliveryOptions");
		sbOptions.Append(" Version=\"3\">");
		sbOptions.Append("<TimeFactor>");
		sbOptions.Append(Engine.timeFactor);
		sbOptions.Append("</TimeFactor>");
		sbOptions.Append("<EventID>");
		sbOptions.Append(1);
		sbOptions.Append("</EventID>");
		sbOptions.Append("<ExternalCenterID>");
		sbOptions.Append(Engine.externalCenterId);
		sbOptions.Append("</ExternalCenterID>");
		sbOptions.Append("<Overrides>");
		sbOptions.Append(Engine.testOverrides);
		sbOptions.Append("</Overrides>");
		sbOptions.Append("<Options>");
		sbOptions.Append(Engine.testOptions);
		sbOptions.Append("</Options>");
		sbOptions.Append("<CandidateID>");
		sbOptions.Append(0);
		sbOptions.Append("</CandidateID>");
		sbOptions.Append("<Language>");
		sbOptions.Append(Engine.examLanguage);
		sbOptions.Append("</Language>");
		sbOptions.Append("<FormID>");
		sbOptions.Append(Engine.formId);
		sbOptions.Append("</FormID>");
		sbOptions.Append("<URID>");
		sbOptions.Append(Engine.startUrid);
		sbOptions.Append("</URID>");
		// Tools appear only when nonzero, and the same value fills both ConfigurableTools and
		// EnabledTools.
		if (Engine.configuredTools != 0)
		{
			sbOptions.Append("<ConfigurableTools>");
			sbOptions.Append(Engine.configuredTools);
			sbOptions.Append("</ConfigurableTools>");
			sbOptions.Append("<EnabledTools>");
			sbOptions.Append(Engine.configuredTools);
			sbOptions.Append("</EnabledTools>");
		}
		sbOptions.Append("</DeliveryOptions>");

		// retrieve error information if stored on disk
		Engine.LogDriver(String.Format("Start VELTADORStart - Urid: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Overrides: {4}", Engine.startUrid, Engine.examLanguage, Engine.programId, Engine.testOptions, Engine.testOverrides));
		// With no program id nothing is processed and retVal stays null.
		if (Engine.programId != 0)
		{
			bool errorSeen = false;
			string lasterrorFullPath = Path.Combine(Engine.workingPath, Engine.resultId.ToString() + ".lasterror");
			string javascriptErrorLine = String.Empty;
			string javascriptErrorUrl = String.Empty;
			string javascriptErrorMsg = String.Empty;
			string errorLocation = String.Empty;
			string errorItems = String.Empty;

			// A stored start error is reported once: its code replaces the SE query value, and the
			// file is deleted. A failed delete is ignored, so the same error can be reported again
			// on the next start.
			if (File.Exists(lasterrorFullPath))
			{
				XmlDocument doc = new XmlDocument();
				doc.Load(lasterrorFullPath);
				errorSeen = true;
				urid = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "code", "");
				javascriptErrorMsg = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "msg", "");
				javascriptErrorUrl = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "url", "");
				errorItems = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "items", "");
				errorLocation = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "location", "");
				javascriptErrorLine = VELTADORUtility.GetAttributeValue(doc.DocumentElement, "line", "");
				try
				{
					File.Delete(lasterrorFullPath);
				}
				catch
				{
				}
			}

			CMD cmd = new CMD();
			cmd.ProgramID = Engine.programId;

			// fill in ResourceLocation
			cmd.ResourceLocation = Engine.resourceLocation;
			cmd.ResourceType = IStorage.EnumStorageLocation.slFiles;

			// fill in ResultLocation
			cmd.ResultLocation = Engine.resultLocation;
			cmd.ResultType = IStorage.EnumStorageLocation.slFiles;

			// fill in misc
			cmd.SupportPath = Engine.supportLocation;
			cmd.CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser;
			cmd.MaxMediaSize = 0;
			cmd.ContainerPassword = Engine.containerPassword;

			// fill in completed setting
			cmd.CompletedRestartInstruction = Navigator.EnumRestartInstruction.Ignore;
			cmd.CompletedRestartDisableTiming = true;

			// fill in OverrideCheckStatusInterval
			string overrideCheckTimespan = ProgramConfiguration.GetProgramConfiguration(Engine.programId,
				"OverrideCheckStatusInterval", true);
			// An empty setting leaves the command default. A non-numeric value throws from
			// Convert.ToInt64.
			if (overrideCheckTimespan.Length > 0)
				cmd.OverrideCheckStatusInterval = Convert.ToInt64(overrideCheckTimespan);


			// specify this is from the VELTADOR.aspx?start
			cmd.IsStart = true;

			// make sure this session is recorded
			cmd.ResultMethodID = 1;

			// fill in more fields
			cmd.UIStyle = Engine.uiStyle;
			if (!String.IsNullOrEmpty(nvc["res"]))
				cmd.VideoResolution = nvc["res"];
			if (!String.IsNullOrEmpty(nvc["color"]))
				cmd.ColorsString = nvc["color"];
			cmd.ValidationGuid = Guid.NewGuid().ToString();

			// fill in values used by start error tracking on the server
			cmd.StartErrorString = urid;

			// customer prefs
			switch (Engine.programId)
			{
				// Programs 208 and 211 get cut, copy and paste value 1 + 2 + 4 = 7. The same
				// switch is repeated in VELTADORPage and VELTADORMediaPage and must be kept in step with
				// them.
				case 208:
				case 211:
					cmd.EnableCutCopyPaste = 1 + 2 + 4;
					break;
			}

			// javascript start error
			if (!String.IsNullOrEmpty(urid))
			{
				errorSeen = true;
				switch (urid)
				{
					case "1":
						cmd.StartTypeID = 9;
						break;
					case "5":
						cmd.StartTypeID = 5;
						errorSeen = false;
						break;
					case "1001":
					case "1002":
					case "1003":
					case "1004":
					case "1005":
					case "1006":
					case "1007":
					case "2001":
					case "2002":
					case "2003":
					case "3001":
					case "3002":
					case "4001":
						cmd.StartTypeID = 8;
						break;
					case "9000":
						cmd.StartTypeID = 14;
						break;
					default:
						cmd.StartTypeID = 10;
						break;
				}
				if (!String.IsNullOrEmpty(javascriptErrorLine))
					cmd.JavascriptErrorLineString = javascriptErrorLine;
				if (!String.IsNullOrEmpty(javascriptErrorUrl))
					cmd.JavascriptErrorUrl = javascriptErrorUrl;
				if (!String.IsNullOrEmpty(javascriptErrorMsg))
					cmd.JavascriptErrorMsg = javascriptErrorMsg;
				if (!String.IsNullOrEmpty(errorLocation))
					cmd.ErrorLocation = errorLocation;
				if (!String.IsNullOrEmpty(errorItems))
					cmd.ErrorItems = errorItems;
				cmd.ErrorSeen = errorSeen;
			}

			cmd.NotEquated = !Engine.isEquated;
			cmd.FormID = Engine.formId;

			string container = String.Empty;
			string version = String.Empty;
			string culture = String.Empty;
			// SplitURID fills container and version. These select the HtmlStrict and MetaIE
			// settings and are kept in Engine.container.
			VELTADORUtility.SplitURID(Engine.startUrid, ref container, ref version, ref culture);
			Engine.container = container;
			cmd.Html5Strict = ProgramConfiguration.GetProgramConfiguration(Engine.programId, "HtmlStrict", true, container, version, "Win");
			cmd.MetaIE = ProgramConfiguration.GetProgramConfiguration(Engine.programId, "MetaIE", true, container, version, "Win");
			cmd.ForcedTestOptionsString = ProgramConfiguration.GetProgramConfiguration(Engine.programId, "ForcedTestOptions", true);

			// stuff which would normally be embedded in the URLs
			cmd.XMLInformation = sbOptions.ToString();
			cmd.AllowSolutions = false;

		   // parse local server attributes
			if (!String.IsNullOrEmpty(localServerId))
			{
				localCacheUrl = localServerId;
				cmd.LocalServerID = localServerIdNum;
			}
			if (!String.IsNullOrEmpty(localCacheUrl))
				cmd.ResultMethodID = 5;

			// browser preference settings
			cmd.UserAgent = strUserAgent;
			cmd.BrowserLanguage = request.Headers["Accept-Language"];
			cmd.IPAddress = "";
			if (nvc["Browser"] != null && nvc["Browser"].Length != 0)
				cmd.Browser = nvc["Browser"];
			cmd.UseAnnotations = true;

			// The server result id is sent only on a restart, while the local result id is always
			// sent.
			if (Engine.isRestart)
				cmd.ResultID = Engine.resultId;
			else
				cmd.ResultID = 0;
			cmd.LocalResultID = Engine.resultId;
			long returnValue = cmd.ProcessRequest(cmdType);

			// if already completed, clear the local cache URL
			if (cmd.ResultIsComplete)
				localCacheUrl = String.Empty;

			// A handler is built only for return values 1 (HTML) and 2 (binary). Return 0 leaves
			// retVal null and skips the driver state and security data.
			if (returnValue == 0L || String.IsNullOrEmpty(localCacheUrl))
			{
				switch (returnValue)
				{
					case 1L:
						retVal = ResourceHandler.FromString(ApplyJavascriptTooltips(cmd.StringData, true), null, true, "text/html");
						break;
					case 2L:
						retVal = ResourceHandler.FromByteArray(cmd.BinaryData, cmd.ContentType);
						break;
				}

				// create the VELTADORTool object
				if (returnValue != 0L)
				{
					if (!cmdType.Equals("VIEWSCOREREPORT", StringComparison.OrdinalIgnoreCase))
					{
						this.veltadorSQS = new SecureQueryString();
						this.veltadorSQS.ParseTimeBasedData(SecureQueryString.BuildTimeBasedSecurityData(cmd, 8));
					}
					else
						this.veltadorSQS = new SecureQueryString();

					// put external tools on
					Engine.WriteDriverState(Engine.resultId, DriverState.Started);
				}
			}

			Engine.LogDriver(String.Format("End VELTADORStart - Urid: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Overrides: {4}, Return: {5}", Engine.startUrid, Engine.examLanguage, Engine.programId, Engine.testOptions, Engine.testOverrides, returnValue));
		}
		else
			Engine.LogDriver(String.Format("End VELTADORStart - Urid: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Overrides: {4}, Return: Invalid ProgramId", Engine.startUrid, Engine.examLanguage, Engine.programId, Engine.testOptions, Engine.testOverrides));

		return retVal;
	}

	/// <summary>
	/// ITDs the translations page.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORTranslationsPage(IRequest request)
	{
		Uri url = new Uri(request.Url);
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		string name = nvc["name"];
		string type = nvc["type"];
		string customStr = nvc["custom"];
		string programIdStr = nvc["programid"];
		string languageFilter = nvc["language"];
		long programId = 0;
		long custom = 0;

		// Unparsable values leave 0, which selects only translations without a custom or program
		// tag.
		long.TryParse(programIdStr, out programId);
		long.TryParse(customStr, out custom);

		// get the language from the header of the request
		string[] userLanguages = ParseMultivalueHeader(request.Headers["Accept-Language"]);

		// build sorted list of languages
		bool languageEnglish = false;
		int languagesUsed = 0;
		OrderedDictionary languagesList = new OrderedDictionary();
		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;

		// if a particular language was requested, use it
		if (!String.IsNullOrEmpty(languageFilter))
		{
			foreach (CultureInfo culture in CultureInfo.GetCultures(CultureTypes.SpecificCultures))
			{
				// find the language code passed in
				if (culture.ThreeLetterWindowsLanguageName.Equals(languageFilter, StringComparison.Ordinal))
				{
					// get the two letter code
					string fullLanguage = culture.Name;
					if (String.IsNullOrEmpty(fullLanguage) || fullLanguage.Length < 2)
						break;
					string language = fullLanguage.Substring(0, 2).ToLowerInvariant();
					string localeSpecific = fullLanguage.PadRight(5).Substring(0, 5).Trim().ToLowerInvariant();

					// add two letter language and locale specific if we haven't seen it before
					languagesList.Add(localeSpecific, localeSpecific);
					languagesList.Add(language, language);

					// if the language is english, note that we've seen it so we don't add it again
					if (language.Equals("en", StringComparison.Ordinal))
						languageEnglish = true;
					break;
				}
			}
		}

		// Header entries are cut to five characters and anything after ';' is dropped. "en-US"
		// gives "en-us", "en;q=0.8" gives "en", and "de" gives "de".
		if (userLanguages != null && userLanguages.Length > 0)
		{
			// process each language in the list
			foreach (string userLanguage in userLanguages)
			{
				if (!String.IsNullOrEmpty(userLanguage) && userLanguage.Length >= 2)
				{
					string language = userLanguage.Substring(0, 2).ToLowerInvariant();
					string localeSpecific = userLanguage.PadRight(5).Substring(0, 5).Trim().ToLowerInvariant();
					int semicolonIndex = localeSpecific.IndexOf(";", StringComparison.Ordinal);
					if (semicolonIndex != -1)
						localeSpecific = localeSpecific.Substring(0, semicolonIndex);

					// add two letter language and locale specific if we haven't seen it before
					if (!languagesList.Contains(localeSpecific))
					{
						languagesList.Add(localeSpecific, localeSpecific);
						if (!languagesList.Contains(language))
							languagesList.Add(language, language);
						else
						{
							// Removing and re-adding moves the two-letter code behind the newest
							// locale of that language. For "en-US,en-GB", the order becomes
							// "en-us,en-gb,en".
							languagesList.Remove(language);
							languagesList.Add(language, language);
						}

						// if the language is english, note that we've seen it so we don't add it again
						if (language.Equals("en", StringComparison.Ordinal))
							languageEnglish = true;
					}
				}
			}
		}

		// add english in case there wasn't an english language
		if (!languageEnglish)
			languagesList.Add("en", "en");

		// convert the list of languages to a string
		StringBuilder buffer = new StringBuilder();
		foreach (string langItem in languagesList.Values)
		{
			++languagesUsed;
			if (buffer.Length > 0)
				buffer.Append(",");
			buffer.Append(langItem);
		}

		// return translations script
		return ResourceHandler.FromString(GetLanguageVariables(buffer.ToString(), name, type, custom, programId), null, true, "text/javascript");
	}


	/// <summary>
	/// ITDs the page.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORPage(IRequest request)
	{
		IResourceHandler retVal = null;
		Uri url = new Uri(request.Url);
		// get the query string, and call the processor method in VELTADORTool
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		NameValueCollection postBody = new NameValueCollection();
		VELTADOR.CMD veltadorTool = null;
		string strUserAgent = request.Headers["User-Agent"];
		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;

		// get the command in upper case
		string cmd = nvc["CMD"];
		if (String.IsNullOrEmpty(cmd))
			cmd = "";
		else
			cmd = cmd.ToUpperInvariant();

		// Only byte elements are parsed, and when there are several, the last one replaces the
		// others.
		if (request.Method == "POST")
		{
			using (var postData = request.PostData)
			{
				var elements = postData.Elements;
				var charSet = request.GetCharSet();
				foreach (var element in elements)
				{
					// UrlEncoded must be the one we are looking for
					if (element.Type == PostDataElementType.Bytes)
					{
						postBody = HttpUtility.ParseQueryString(element.GetBody(charSet));
					}
				}
			}
		}
		string localCacheUrl = String.Empty;
		bool sameMediaUrl = true;
		switch (cmd)
		{
			// PING answers with the posted PingValue, HTML-encoded, before any data is decoded.
			case "PING":
				return ResourceHandler.FromString(HttpUtility.HtmlEncode(postBody["PingValue"]), null, true, "text/html");
			case "STARTMEDIACACHE":
				sameMediaUrl = false;
				localCacheUrl = postBody["localCacheUrl"];
				break;
		}

		// decode data
		string queryString = nvc["data"];
		if (String.IsNullOrEmpty(queryString))
			return null;

		// get data for request
		SecureQueryString sqs = new SecureQueryString();
		sqs.ParseQueryStringData(queryString);
		long resultId = sqs.ResultID;
		long programId = sqs.ProgramID;
		long formId = sqs.FormID;
		long flags = sqs.Flags;
		string validationGuid = sqs.ValidationGuid;
		// By default the media URL comes from the secure data. STARTMEDIACACHE takes it from the
		// post instead and counts as a change only when it differs. A change triggers the rebuild
		// at the end.
		if (sameMediaUrl)
			localCacheUrl = sqs.MediaUrlOverride;
		else if (localCacheUrl.Equals(sqs.MediaUrlOverride, StringComparison.Ordinal))
			sameMediaUrl = true;
		string language = sqs.Language;
		long testOptions = sqs.TestOptions;
		long customOptions = sqs.CustomOptions;
		string errorUrl = sqs.ErrorUrl;
		string uiStyle = sqs.UIStyle;
		string containerVersion = sqs.ContainerVersion;

		// get posted data to request
		string timeSpent = postBody["TimeSpentOnObject"];
		string items = postBody["CurrentItems"];
		if (timeSpent == null)
			timeSpent = "0";
		if (items == null)
			items = "";
		// Commas in the item list are replaced only for the log lines.
		items = items.Replace(",", " & ");
		long timeSpentLong = 0;
		Int64.TryParse(timeSpent, out timeSpentLong);

		// A request without both a result id and a program id is logged as an error and gets no
		// handler.
		if (resultId == 0 || programId == 0)
		{
			Engine.LogError(String.Format("VELTADORPage - Command: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Items: {4}, TimeSpent: {5}", cmd, language, programId, testOptions, items, timeSpentLong));
			return null;
		}
		else
			Engine.LogDriver(String.Format("Start VELTADORPage - Command: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Items: {4}, TimeSpent: {5}", cmd, language, programId, testOptions, items, timeSpentLong));

		veltadorTool = new VELTADOR.CMD();
		veltadorTool.ProgramID = programId;
		veltadorTool.FormID = formId;
		veltadorTool.Flags = flags;
		veltadorTool.FormVars = postBody;

		// fill in ResourceLocation
		veltadorTool.ResourceLocation = Engine.resourceLocation;
		veltadorTool.ResourceType = IStorage.EnumStorageLocation.slFiles;

		// fill in ResultLocation
		veltadorTool.ResultLocation = Engine.resultLocation;
		veltadorTool.RestrictedConnection = "";
		veltadorTool.ResultType = IStorage.EnumStorageLocation.slFiles;

		// fill in misc
		veltadorTool.CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser;
		veltadorTool.MaxMediaSize = 0;

		// specify don't restart if completed
		veltadorTool.CompletedRestartInstruction = Navigator.EnumRestartInstruction.Ignore;
		veltadorTool.CompletedRestartDisableTiming = true;
		veltadorTool.ContainerPassword = Engine.containerPassword;
		veltadorTool.SupportPath = Engine.supportLocation;
		veltadorTool.TestOptions = testOptions;
		switch (programId)
		{
			case 208:
			case 211:
				veltadorTool.EnableCutCopyPaste = 1 + 2 + 4;
				break;
		}

		// if clean option is passed in, don't use the test options value
		if (!String.IsNullOrEmpty(nvc["options"]) && PublicUtility.IsStringNumeric(nvc["options"]))
		{
			// The low 28 bits (268435455) of the query value replace the options, except the bits
			// in 49988, which keep their value from the secure data. For example, a query value of
			// 0 yields testOptions & 49988. The query value must be numeric or this block is
			// skipped.
			long clearOptions = 268435455;
			long preserveOptions = 49988;
			long moveOptions = clearOptions & ~preserveOptions;
			long newOptions = Convert.ToInt64(nvc["options"]) & moveOptions;
			long existingOptions = testOptions & preserveOptions;
			veltadorTool.TestOptions = (newOptions | existingOptions);
		}
		veltadorTool.CustomOptions = customOptions;

		// fill in VELTADOR-specific properties
		veltadorTool.ErrorUrl = errorUrl;
		veltadorTool.UIStyle = uiStyle;
		veltadorTool.ContainerVersion = containerVersion;
		veltadorTool.ValidationGuid = validationGuid;

		// determine if we should force the result ID (for movers it might not match the result ID in the itdxml file
		if (!String.IsNullOrEmpty(nvc["cohort"]) && nvc["cohort"].Equals("1", StringComparison.Ordinal))
			veltadorTool.IsCohortCommand = true;
		else if (cmd.Equals("PROCTORNAV", StringComparison.OrdinalIgnoreCase))
		{
			string proctorSequence = nvc["NAVSEQ"];
			int proctorSequenceValue = 1;
			veltadorTool.ProctorNavCommand = nvc["NAVCMD"];
			if (int.TryParse(proctorSequence, out proctorSequenceValue))
				veltadorTool.ProctorCommandSequence = proctorSequenceValue;
			else
				veltadorTool.ProctorCommandSequence = 1;
		}

		// parse query string parameter for check complete setting (discourage use of this)
		if (!String.IsNullOrEmpty(nvc["checkcomplete"]))
			veltadorTool.CheckComplete = nvc["checkcomplete"];

		// check if we have a media url override (for offline support)
		if (localCacheUrl != null)
			veltadorTool.MediaUrlOverride = localCacheUrl;
		else
			veltadorTool.MediaUrlOverride = String.Empty;

		// video resolution and colors
		if (!String.IsNullOrEmpty(nvc["res"]))
			veltadorTool.VideoResolution = nvc["res"];
		if (!String.IsNullOrEmpty(nvc["color"]))
			veltadorTool.ColorsString = nvc["color"];

		// browser preference settings
		veltadorTool.UserAgent = strUserAgent;
		veltadorTool.Html5Strict = sqs.HtmlStrict;
		veltadorTool.MetaIE = sqs.MetaIE;
		veltadorTool.ForcedTestOptionsString = ProgramConfiguration.GetProgramConfiguration(programId,
			"ForcedTestOptions", true);
		veltadorTool.BrowserLanguage = request.Headers["Accept-Language"];

		// get required preferences from query string
		veltadorTool.Code = nvc["code"];
		veltadorTool.CodeGUID = nvc["guid"];
		// item takes precedence over name for the target.
		string tmp = nvc["item"];
		if (!String.IsNullOrEmpty(tmp))
			veltadorTool.Target = tmp;
		else
		{
			tmp = nvc["name"];
			veltadorTool.Target = tmp;
		}
		veltadorTool.TargetType = nvc["type"];
		tmp = nvc["reviewmode"];
		if (!String.IsNullOrEmpty(tmp))
			veltadorTool.ReviewMode = tmp;

		// get optional preferences from query string
		veltadorTool.SaveCounterString = postBody["SaveCounter"];
		veltadorTool.NavigationTimeString = postBody["NavigationTime"];
		if (nvc["ss"] == "1")
			veltadorTool.CheckSessionStatus = true;
		tmp = nvc["Browser"];
		if (!String.IsNullOrEmpty(tmp))
			veltadorTool.Browser = tmp;
		tmp = nvc["ScriptLanguage"];
		if (!String.IsNullOrEmpty(tmp))
			veltadorTool.ScriptLanguage = tmp;
		tmp = nvc["annotations"];
		if (!String.IsNullOrEmpty(tmp))
			veltadorTool.UseAnnotations = Convert.ToBoolean(Convert.ToInt32(tmp));

		// get passed in source and target height information (if any)
		int testHeight = 0;
		tmp = nvc["height"];
		if (!String.IsNullOrEmpty(tmp) && Int32.TryParse(tmp, out testHeight))
			veltadorTool.Height = testHeight;
		tmp = nvc["width"];
		if (!String.IsNullOrEmpty(tmp) && Int32.TryParse(tmp, out testHeight))
			veltadorTool.Width = testHeight;

		// set cmd fields from values retrieved from query string
		veltadorTool.ResultID = resultId;
		// The swap commands take their language from the query. Every other command uses the
		// secure data language, or "ENU" when that is empty.
		if (cmd.Equals("SWAPCONTENTLANGUAGE", StringComparison.Ordinal) || cmd.Equals("SWAPLANGUAGE", StringComparison.Ordinal))
			veltadorTool.Language = nvc["language"];
		else
		{
			if (language != null && language.Length > 0)
				veltadorTool.Language = language;
			else
				veltadorTool.Language = "ENU";
		}
		veltadorTool.URID = nvc["urid"];
		veltadorTool.Parameters = nvc["params"];

		// call the processor method
		long returnValue = veltadorTool.ProcessRequest(cmd);

		// return a value based upon the return value
		switch (returnValue)
		{
			case 1L:
				retVal = ResourceHandler.FromString(ApplyJavascriptTooltips(veltadorTool.StringData, false), null, true, veltadorTool.ContentType);
				break;
			case 2L:
				retVal = ResourceHandler.FromByteArray(veltadorTool.BinaryData, veltadorTool.ContentType);
				break;
		}

		// if complete, go ahead and write the complete
		if (veltadorTool.LocalFinalSave)
		{
			ExamStartData data = Engine.GetExamData(Engine.resultId);
			data.CompleteDateTime = DateTime.UtcNow;
			Engine.SaveExamData(data);
		}

		Engine.LogDriver(String.Format("End VELTADORPage - Command: {0}, Language: {1}, ProgramID: {2}, Options: {3}, Items: {4}, TimeSpent: {5}, MimeType: {6}, Return: {7}", cmd, language, programId, testOptions, items, timeSpentLong, veltadorTool.ContentType, returnValue));
		if (!sameMediaUrl || cmd.Equals("REFRESH", StringComparison.OrdinalIgnoreCase))
		{
			// rebuild the time based security data
			sqs = new SecureQueryString();
			sqs.ParseTimeBasedData(SecureQueryString.BuildTimeBasedSecurityData(veltadorTool, 8));
		}

		return retVal;
	}

	/// <summary>
	/// ITDs the comment page.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORCommentPage(IRequest request)
	{
		Uri url = new Uri(request.Url);
		string strUserAgent = request.Headers["User-Agent"];
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		NameValueCollection postBody = new NameValueCollection();
		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;

		if (request.Method == "POST")
		{
			using (var postData = request.PostData)
			{
				var elements = postData.Elements;
				var charSet = request.GetCharSet();
				foreach (var element in elements)
				{
					// UrlEncoded must be the one we are looking for
					if (element.Type == PostDataElementType.Bytes)
					{
						postBody = HttpUtility.ParseQueryString(element.GetBody(charSet));
					}
				}
			}
		}

		// get parameters
		long programId = 0;
		long resultId = 0;
		string language = String.Empty;
		string sGuid = null;
		string strItem = postBody["ItemName"];
		string strPublishingKey = postBody["PublishingKey"];
		string strComment = postBody["Comment"];

		// retrieve options
		List<CommentData> codeData = new List<CommentData>();

		SecureQueryString sqs = new SecureQueryString();
		sqs.ParseQueryStringData(nvc["data"]);
		resultId = sqs.ResultID;
		programId = sqs.ProgramID;
		long formId = sqs.FormID;
		long flags = sqs.Flags;
		language = sqs.Language;
		// The validation GUID is uppercased before saving. It must not be null.
		sGuid = sqs.ValidationGuid.ToUpperInvariant();

		Engine.LogDriver(String.Format("Start VELTADORComment - Item: {0}, Language: {1}, ProgramID: {2}", strItem, language, programId));

		// call save code
		IStorage store = new VELTADOR.Storage.Storage();
		store.MaintainCompressionMethod = true;
		store.IgnoreCache = true;
		store.ProgramID = programId;
		store.SupportPath = Engine.supportLocation;
		store.ResourcesLocation = Engine.resourceLocation;
		store.ResourcesType = IStorage.EnumStorageLocation.slFiles;
		store.ResultsLocation = Engine.resultLocation;
		store.ResultsType = IStorage.EnumStorageLocation.slFiles;
		store.CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser;
		store.MaxMediaSize = 0;
		store.SaveComment(resultId, strItem, strPublishingKey, strComment, sGuid);

		// return data
		Engine.LogDriver(String.Format("End VELTADORComment - Item: {0}, Language: {1}, ProgramID: {2}, Return: Fail", strItem, language, programId));
		// The reply is "0" whatever SaveComment did; exceptions from it propagate to Create.
		return ResourceHandler.FromString("0", null, true, "text/html");
	}

	/// <summary>
	/// ITDs the update error.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORUpdateError(IRequest request)
	{
		Uri url = new Uri(request.Url);
		string strUserAgent = request.Headers["User-Agent"];
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		NameValueCollection postBody = new NameValueCollection();
		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;

		if (request.Method == "POST")
		{
			using (var postData = request.PostData)
			{
				var elements = postData.Elements;
				var charSet = request.GetCharSet();
				foreach (var element in elements)
				{
					// UrlEncoded must be the one we are looking for
					if (element.Type == PostDataElementType.Bytes)
					{
						postBody = HttpUtility.ParseQueryString(element.GetBody(charSet));
					}
				}
			}
		}

		// get parameters
		long programId = 0;
		long resultId = 0;
		string language = String.Empty;
		string sGuid = null;
		string strItem = postBody["ItemName"];
		string strPublishingKey = postBody["PublishingKey"];
		string strComment = postBody["Comment"];

		// retrieve options
		List<CommentData> codeData = new List<CommentData>();

		SecureQueryString sqs = new SecureQueryString();
		sqs.ParseQueryStringData(nvc["data"]);
		resultId = sqs.ResultID;
		programId = sqs.ProgramID;
		long formId = sqs.FormID;
		long flags = sqs.Flags;
		language = sqs.Language;
		sGuid = sqs.ValidationGuid.ToUpperInvariant();

		Engine.LogDriver(String.Format("Start VELTADORUpdateError - Item: {0}, Language: {1}, ProgramID: {2}", strItem, language, programId));

		// set up storage to record the start error
		IStorage store = new VELTADOR.Storage.Storage();
		store.MaintainCompressionMethod = true;
		store.IgnoreCache = true;
		store.ProgramID = programId;
		store.SupportPath = Engine.supportLocation;
		store.ResourcesLocation = Engine.resourceLocation;
		store.ResourcesType = IStorage.EnumStorageLocation.slFiles;
		store.ResultsLocation = Engine.resultLocation;
		store.ResultsType = IStorage.EnumStorageLocation.slFiles;
		store.CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser;
		store.MaxMediaSize = 0;

		// return data
		try
		{
			// The reply is "1" when storing the start error throws and "0" when it succeeds.
			store.UpdateStartError(resultId, postBody["StoredError"]);
		}
		catch
		{
			Engine.LogDriver(String.Format("End VELTADORUpdateError - Item: {0}, Language: {1}, ProgramID: {2}, Return: Fail", strItem, language, programId));
			return ResourceHandler.FromString("1", null, true, "text/html");
		}

		// return data
		Engine.LogDriver(String.Format("End VELTADORUpdateError - Item: {0}, Language: {1}, ProgramID: {2}, Return: Pass", strItem, language, programId));
		return ResourceHandler.FromString("0", null, true, "text/html");
	}
	/// <summary>
	/// ITDs the media page.
	/// </summary>
	/// <param name="request">The request.</param>
	/// <returns>IResourceHandler.</returns>
	private IResourceHandler VELTADORMediaPage(IRequest request)
	{
		VELTADOR.CMD veltadorTool = null;
		string strUserAgent = request.Headers["User-Agent"];
		Uri url = new Uri(request.Url);
		NameValueCollection nvc = HttpUtility.ParseQueryString(url.Query);
		string urid = nvc["urid"];
		long programId = 0;
		long resultId = 0;
		string uiStyle = "";
		string containerVersion = "";
		string validationGuid = string.Empty;
		string mediaUrlOverride = string.Empty;
		string language = string.Empty;
		SecureQueryString sqs = new SecureQueryString();
		long testOptions = 0;
		long customOptions = 0;

		// determine if we're downloading resource
		string reqAUC = nvc["AUC"];
		string reqDownload = nvc["download"];
		bool sgDownload = !String.IsNullOrEmpty(reqDownload) && reqDownload.Equals("1", StringComparison.Ordinal);

		ProgramConfiguration.PROGRAM_CONFIGURATION_PATH = AppDomain.CurrentDomain.BaseDirectory;
		// Only AUC=1 changes the format of data: it then holds a plain program id, which must be
		// numeric, and there is no result id or GUID. Any other value is decoded as secure data.
		if (String.IsNullOrEmpty(reqAUC) || !reqAUC.Equals("1", StringComparison.Ordinal))
		{
			sqs.ParseQueryStringData(nvc["data"]);
			resultId = sqs.ResultID;
			programId = sqs.ProgramID;
			long formId = sqs.FormID;
			long flags = sqs.Flags;
			validationGuid = sqs.ValidationGuid;
			mediaUrlOverride = sqs.MediaUrlOverride;
			language = sqs.Language;
			testOptions = sqs.TestOptions;
			customOptions = sqs.CustomOptions;
			uiStyle = sqs.UIStyle;
			containerVersion = sqs.ContainerVersion;
		}
		else
		{
			programId = Convert.ToInt64(nvc["data"]);
			language = nvc["language"];
		}
		Engine.LogDriver(String.Format("Start VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}", urid, language, programId));
		// Program id 0 gets no handler.
		if (programId == 0)
			return null;

		// begin processing
		veltadorTool = new VELTADOR.CMD();
		veltadorTool.ProgramID = programId;
		veltadorTool.ResultID = resultId;
		veltadorTool.ValidationGuid = validationGuid;
		veltadorTool.Language = language;
		veltadorTool.MediaUrlOverride = mediaUrlOverride;
		veltadorTool.UserAgent = strUserAgent;

		// fill in ResourceLocation
		veltadorTool.SupportPath = Engine.supportLocation;
		veltadorTool.ResourceLocation = Engine.resourceLocation;
		veltadorTool.ResourceType = IStorage.EnumStorageLocation.slFiles;

		// fill in ResultLocation
		veltadorTool.ResultLocation = Engine.resultLocation;
		veltadorTool.ResultType = IStorage.EnumStorageLocation.slFiles;

		// fill in misc
		veltadorTool.CachingSecurity = IStorage.EnumCachingSecurity.SecureBrowser;
		veltadorTool.MaxMediaSize = 0;
		veltadorTool.ContainerPassword = Engine.containerPassword;
		veltadorTool.TestOptions = testOptions;
		veltadorTool.CustomOptions = customOptions;
		veltadorTool.UIStyle = uiStyle;
		veltadorTool.ContainerVersion = containerVersion;
		switch (programId)
		{
			case 208:
			case 211:
				veltadorTool.EnableCutCopyPaste = 1 + 2 + 4;
				break;
		}

		// populate Code and Name fields which can be used for more advanced
		// log viewing and reporting
		veltadorTool.Code = nvc["code"];
		veltadorTool.CodeGUID = nvc["guid"];
		// urid must be non-null. It may contain at most one '/'; if it has none, at most one '\'.
		// For example, "a/b" passes but "a/b/c" is rejected.
		int i = urid.IndexOf("/", StringComparison.Ordinal);
		if (i == -1)
		{
			i = urid.IndexOf("\\", StringComparison.Ordinal);
			if (i + 1 < urid.Length)
				if (urid.IndexOf("\\", i + 1, StringComparison.Ordinal) >= 0)
				{
					Engine.LogError(String.Format("VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}, Bad Urid", urid, language, programId, veltadorTool.ContentType));
					return null;
				}

		}
		else if (i + 1 < urid.Length)
			if (urid.IndexOf("/", i + 1, StringComparison.Ordinal) >= 0)
			{
				Engine.LogError(String.Format("VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}, Bad Urid", urid, language, programId, veltadorTool.ContentType));
				return null;
			}

		veltadorTool.URID = urid;
		string scriptLanguage = nvc["ScriptLanguage"];
		if (!String.IsNullOrEmpty(scriptLanguage))
			veltadorTool.ScriptLanguage = scriptLanguage;

		// process the request which will generate the output
		veltadorTool.ProcessMediaRequest();

		// only allow download from temp folder
		if ((veltadorTool.CachingSecurity != IStorage.EnumCachingSecurity.Medium) && !String.IsNullOrEmpty(reqAUC) && reqAUC.Equals("1", StringComparison.Ordinal))
		{
			Engine.LogError(String.Format("VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}, Security Violation", urid, language, programId, veltadorTool.ContentType));
			return null;
		}

		// if downloading, split the urid into its parts
		if (sgDownload)
		{
			string container = String.Empty;
			string version = String.Empty;
			string culture = String.Empty;
			VELTADORUtility.SplitURID(urid, ref container, ref version, ref culture);
		}

		// return result
		string mediaUrlLocation = veltadorTool.URIDLocation;

		// Empty or missing binary output is logged as No Data and answered with a null handler.
		if (veltadorTool.BinaryData != null && veltadorTool.BinaryData.Length != 0)
		{
			Engine.LogDriver(String.Format("End VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}, MimeType: {3}", urid, language, programId, veltadorTool.ContentType));
			return ResourceHandler.FromByteArray(veltadorTool.BinaryData, veltadorTool.ContentType);
		}
		else
		{
			Engine.LogError(String.Format("VELTADORMedia - Urid: {0}, Language: {1}, ProgramID: {2}, No Data", urid, language, programId, veltadorTool.ContentType));
			return null;
		}
	}

	/// <summary>
	/// Struct CommentData
	/// </summary>
	public struct CommentData
	{
		/// <summary>
		/// The result identifier
		/// </summary>
		public long ResultID;
		/// <summary>
		/// The item name
		/// </summary>
		public string ItemName;
		/// <summary>
		/// The publishing key
		/// </summary>
		public long PublishingKey;
		/// <summary>
		/// The comment
		/// </summary>
		public string Comment;
	}
}
}
