namespace BRIDATOR.BrowserInformation
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;

    public class SupportedBrowser
    {
        public SupportedBrowser()
        {
        }

#region Properties

        public Int16 Sequence { get; set; } // Represents the integer value of ITS_BrowserInfo_QuerySupportedBrowsers.Sequence
        public string Browser { get; set; } // Represents the string value of ITS_BrowserInfo_QuerySupportedBrowsers.Browser
        public string Version { get; set; } // Represents the string value of ITS_BrowserInfo_QuerySupportedBrowsers.Version
        public bool LoginAllowed { get; set; } // Represents the bool value of ITS_BrowserInfo_QuerySupportedBrowsers.LoginAllowed
        public Int64 ProgramID { get; set; }

#endregion

#region Methods

        /// <summary>
        /// This method determines whether or not the browser is supported based on entries in the SupportedBrowser table,
        /// which are indexed on ApplicationID. It utilizes a compiled list of SupportedBrowser objects to determine
        /// if the current browser v. version is in the limited set.
        /// </summary>
        /// <param name="ApplicationID"> 
        /// The Application ID to use for segregating the SUpported Browsers into a smaller set of specific supported browser versions.
        /// </param>
        /// <param name="connectionString">
        /// The connection string to perform the data retrieval with.
        /// </param>
        /// <returns>
        /// An enumeration of SupportedBrowserResult that indicates whether the browser is supported, in need of update,
        /// or retirement. Possible values 'OK', 'OutOfDate', 'Error' and 'Unknown'.
        /// </returns>
		public static SupportedBrowserResult CheckBrowser(Int64 ApplicationID, string connectionString)
        {
            // A ProgramID of -1 means only the default rows apply. Only the major version is
            // compared.
            return CheckBrowser(ApplicationID, -1, connectionString, false);
        }

        public static SupportedBrowserResult CheckBrowser(Int64 ApplicationID, Int64 ProgramID, string connectionString)
        {
            // Compares only the major version of the user's browser.
            return CheckBrowser(ApplicationID, ProgramID, connectionString, false);
        }

        /// <summary>
        /// Result meanings. OK means the user's version is above every row checked. OutOfDate means
        /// it is at or below a row that allows login. Error means it is rejected. Unknown means no
        /// rows apply to this browser.
        /// </summary>
        public static SupportedBrowserResult CheckBrowser(Int64 ApplicationID, Int64 ProgramID, string connectionString, bool doFullVersionComparison)
        {
            // The UserAgent is kept in a local variable, so each call reads only its own
            // browser information.
            var browserInformation = new UserAgent();

            // Query the list of supported browsers for this application from the database.
            var supportedBrowserList = SupportedBrowserQuery(ApplicationID, connectionString);
            List<SupportedBrowser> lstSpecificApplications = new List<SupportedBrowser>();

            // A null list or an application with no rows at all returns Unknown before any
            // filtering is done.
            if (supportedBrowserList == null || supportedBrowserList.Count == 0)
                return SupportedBrowserResult.Unknown;

            string dbBrowserVersion = string.Empty;
            bool isLoginAllowed = false;

            if (ProgramID > 0)
            { //check specific to ProgramID
                // Only a positive ProgramID narrows the rows. Zero or -1 skips this filter, so the
                // default rows (ProgramID <= 0) are used below.
                lstSpecificApplications = supportedBrowserList.Where(sb => sb.ProgramID == ProgramID).ToList();
            }
            if (lstSpecificApplications.Count > 0)
                supportedBrowserList = lstSpecificApplications;
            else // we found nothing for the ProgramID, get all default rows
                supportedBrowserList = supportedBrowserList.Where(sb => sb.ProgramID <= 0).ToList();

            // The comparison is exact and case-sensitive, so the stored Browser text must match
            // UserAgent.Browser exactly. With no match the list becomes empty and the result is
            // Unknown.
            supportedBrowserList = supportedBrowserList.Where(sb => sb.Browser == browserInformation.Browser ).ToList();
            supportedBrowserList = supportedBrowserList.OrderBy(s => s.Sequence).ToList(); 

            // Determine which browser we are after in the supportedBrowserList that was returned.
            if (supportedBrowserList.Count > 0)
            {
                // The first item here should be considered the highest minimum version
                // supported software that we can run with.
                var latestSupportedBrowser = supportedBrowserList.FirstOrDefault();
                string userBrowserVersion = browserInformation.BrowserVersion;

                if(!doFullVersionComparison)
                {
                    // if we should only compare the main version, set the user browser version to the Major Version.
                    userBrowserVersion = browserInformation.BrowserMajorVersion.ToString();
                }

                // We are only bothering to check the latest / highest supported browser version here.
                if (CompareVersions(latestSupportedBrowser.Version, userBrowserVersion) > 0)
                {
                    return SupportedBrowserResult.Error;
                }

                // An Application supports one or more browsers,
                // So, iterate the list of supported browsers to find the browser that matches the users current browser.
                foreach (SupportedBrowser supportedBrowser in supportedBrowserList)
                {
                    // The DB Version is the minimum version we will ever allow.
                    dbBrowserVersion = supportedBrowser.Version;
                    isLoginAllowed = supportedBrowser.LoginAllowed;

                    // Rows are in ascending Sequence order, so the first row whose minimum is at
                    // or above the user's version decides the result. Equal counts as "at or
                    // above", so a user exactly on a listed version is never reported OK by that
                    // row.
                    if (CompareVersions(dbBrowserVersion, userBrowserVersion) >= 0)
                    {
                        return isLoginAllowed ? SupportedBrowserResult.OutOfDate : SupportedBrowserResult.Error;
                    }
                }

                // the browser is newer than every listed version, so it is supported.
                return SupportedBrowserResult.OK;
            }

            // The browser list we were supplied was empty, 
            // thus there are no defined rules for browsers for this application.
            return SupportedBrowserResult.Unknown;
        }

        /// <summary>
        /// Attempts to compare the version elements provided by the browser with the version
        /// string retrieved from the database.
        /// </summary>
        /// <param name="dbBrowserVersion"> The database Browser version for the specific browser type.</param>
        /// <param name="browserVersion"> The current browser version for the specific browser type.</param>
        /// <returns>
        ///     -1 if dbBrowserVersion is before browserVersion
        ///      0 if dbBrowserVersion is the same as browserVersion
        ///      1 if dbBrowserVersion is after browserVersion
        /// </returns>
        static int CompareVersions(string dbBrowserVersion, string browserVersion)
        {
            // Either string can make the Version constructor throw (for example "latest"). The
            // exception is not caught and reaches the caller of CheckBrowser.
            Version browserVersionObject = new Version(ConvertToVersionFormat(browserVersion));
            Version dbVersionObject = new Version(ConvertToVersionFormat(dbBrowserVersion));

            // Version.CompareTo treats unset components as lower, so "10.0" compares below
            // "10.0.0".
            return dbVersionObject.CompareTo(browserVersionObject);
        }

        static string ConvertToVersionFormat(string version)
        {

            // A missing version sorts as 0.0, below any real version.
            if (String.IsNullOrEmpty(version))
                return "0.0";


            // Converts comma-separated versions to dotted form before parsing, so "11,0" becomes
            // "11.0".
            version = version.Replace(",", ".");

            // if we already contain a dot, the version is usable as is
            if (version.Contains("."))
            {
                return version;
            }

            // else, we are a single-number version only.
            return string.Concat(version, ".0");
        }

        /// <summary>
        /// Executes the ITS_BrowserInfo_QuerySupportedBrowsers stored procedure and returns the supported browsers.
        /// </summary>
        /// <param name="ApplicationID"> 
        /// The Application ID to use for segregating the SUpported Browsers into a smaller set of specific supported browser versions.
        /// </param>
        /// <param name="connectionString">
        /// The connection string to perform the data retrieval with.
        /// </param>
        /// <returns>
        /// A list fo SupportedBrowser objects that match the Application ID parameter.
        /// We can then refine the list based on rules in the calling method.
        /// </returns>
        static List<SupportedBrowser> SupportedBrowserQuery(Int64 ApplicationID, string connectionString)
        {
            List<SupportedBrowser> listOfSupportedBrowsers = new List<SupportedBrowser>();

            // Query the database for the supported browser list.
            using (SqlConnection sqlCon = new SqlConnection(connectionString))
            {
                using (SqlCommand sqlCmd = new SqlCommand())
                {
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.Connection = sqlCon;

                    // Specify all of the parameters and types
                    SqlParameter paraApplicationID = new SqlParameter
                    {
                        ParameterName = "@ApplicationID",
                        SqlDbType = SqlDbType.BigInt,
                        Size = 8,
                        Direction = ParameterDirection.Input,
                        Value = ApplicationID
                    };

                    sqlCmd.CommandText = "dbo.ITS_BrowserInfo_QuerySupportedBrowsers";
                    sqlCmd.Parameters.Add(paraApplicationID);

                    sqlCon.Open();

                    using (SqlDataReader rsSupportedBrowsers = sqlCmd.ExecuteReader())
                    {
                        while (rsSupportedBrowsers.Read())
                        {
                            // Populate the browser list.
                            SupportedBrowser supportedBrowser = new SupportedBrowser();
                            // Sequence is parsed from its text form, so a NULL or an out-of-range
                            // value throws here.
                            supportedBrowser.Sequence = Convert.ToInt16(rsSupportedBrowsers["Sequence"].ToString());
                            supportedBrowser.Browser = rsSupportedBrowsers["Browser"].ToString();
                            supportedBrowser.Version = rsSupportedBrowsers["Version"].ToString();
                            // Convert.ToBoolean throws on DBNull, so the LoginAllowed column must
                            // be non-null.
                            supportedBrowser.LoginAllowed = Convert.ToBoolean(rsSupportedBrowsers["LoginAllowed"]);
                            // A NULL ProgramID reads back as empty text and is stored as -1, which
                            // marks the row as a default row.
                            if (!string.IsNullOrEmpty(rsSupportedBrowsers["ProgramID"].ToString()))
                            {
                                supportedBrowser.ProgramID = Convert.ToInt64(rsSupportedBrowsers["ProgramID"]);
                            }
                            else
                            {
                                supportedBrowser.ProgramID = -1;
                            }

                            listOfSupportedBrowsers.Add(supportedBrowser);
                        }

                        rsSupportedBrowsers.Close();
                    }
                }

                sqlCon.Close();
            }

            return listOfSupportedBrowsers;
        }

#endregion
    }      
}
