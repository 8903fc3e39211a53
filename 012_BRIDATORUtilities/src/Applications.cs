using BRIDATOR.Configuration;
using BRIDATOR.Data;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web;

namespace BRIDATOR.Utilities
{
    /// <summary>
    /// Static wrappers around stored procedures. The procedures that take a channel use the
    /// APPS20_1 names, and the ones without a channel use the APPS names. Each overload without a
    /// connection string passes an empty one, which selects the main connection.
    /// </summary>
    public class Applications
    {

        /// <summary>
        /// Registers the this application with the system property DB. DOESN'T USE THE WCF SERVICE
        /// </summary>
        /// <param name="applicationName"></param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        /// <returns></returns>
        public static long Register(string applicationName, string mainConnectionString)
        {
            // The name size is bridator length plus one, so a name of 10 characters is sent as
            // VarChar(11). @ApplicationID has no value and is read back after the call.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationName", SqlDbType.VarChar, applicationName.Length + 1, applicationName),
                SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt)
            };
            // An empty or null connection string falls back to the configured main connection
            // string. The same rule applies in every method of this class.
            if (string.IsNullOrEmpty(mainConnectionString))
                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS_RegisterApplication", parameters);
            else
                SqlHelper.ExecuteNonQuery(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS_RegisterApplication", parameters);

            // The procedure fills @ApplicationID as an output. This method returns 0 when the
            // parameter holds no value, so 0 stands for "not registered".
            if (parameters[1].Value == null)
                return 0;

            // The cast assumes the output arrives as a boxed long, which matches the BigInt type
            // declared for @ApplicationID.
            return (long)parameters[1].Value;
        }

        public static long Register(string applicationName)
        {
            return Register(applicationName, string.Empty);
        }

        /// <summary>
        /// Gets the value of a specified property of an application, for a specific program in a specific channel (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="channelId"></param>
        /// <param name="key"></param>
        /// <param name="mainConnectionString"></param>
        /// <returns></returns>
        public static string GetProperty(long applicationId, long programId, long channelId, string key, string mainConnectionString)
        {
            // An null or empty key returns an empty string without touching the database, which is
            // the same result as a key that has no value.
            if (key == null || key.Length == 0)
                return string.Empty;

            // The order of this array fixes the output index read after the call.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId),
				programId != 0 ? SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId) : SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 0, DBNull.Value),
                channelId != 0 ? SqlHelper.MakeParam("@ChannelID", SqlDbType.BigInt, 8, channelId) : SqlHelper.MakeParam("@ChannelID", SqlDbType.BigInt, 0, DBNull.Value),
				SqlHelper.MakeParam("@Key", SqlDbType.VarChar, key.Length +1, key),
				SqlHelper.MakeParam("@Value", SqlDbType.VarChar, 4000)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS20_1_GetProperty", parameters);
            else
                SqlHelper.ExecuteNonQuery(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS20_1_GetProperty", parameters);

            // The index 4 points at @Value because it is the fifth entry in the array above, so
            // reordering or adding parameters must move this index too. Convert.ToString turns a
            // DBNull output into an empty string, so callers cannot tell a missing property from
            // one stored as empty.
            return Convert.ToString(parameters[4].Value);
        }

        /// <summary>
        /// Gets the value of a specified property of an application, for a specific program (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="key"></param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        /// <returns></returns>
        public static string GetProperty(long applicationId, long programId, string key, string mainConnectionString)
        {
            if (key == null || key.Length == 0)
                return string.Empty;

            // The program id uses the same 0-to-NULL rule as the channel overload. Passing 0 here
            // asks for the property at application level only.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId),
				programId != 0 ? SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId) : SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 0, DBNull.Value),
				SqlHelper.MakeParam("@Key", SqlDbType.VarChar, key.Length+1, key),
				SqlHelper.MakeParam("@Value", SqlDbType.VarChar, 4000)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS_GetProperty", parameters);
            else
                SqlHelper.ExecuteNonQuery(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS_GetProperty", parameters);

            // Index 3 is @Value in this four-entry array, not 4 as in the channel overload,
            // because there is no @ChannelID here.
            return Convert.ToString(parameters[3].Value);
        }


        /// <summary>
        /// Gets the value of a specified property of an application, for a specific program (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        public static string GetProperty(long applicationId, long programId, string key)
        {
            return GetProperty(applicationId, programId, key, string.Empty);
        }

        /// <summary>
        /// Gets the value of a specified property of an application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="key"></param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        /// <returns></returns>
        public static string GetProperty(long applicationId, string key, string mainConnectionString)
        {
            // Passing 0 as the program id makes @ProgramID NULL, which reads the property at
            // application level.
            return GetProperty(applicationId, 0, key, mainConnectionString);
        }

        /// <summary>
        /// Gets the value of a specified property of an application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="key"></param>
        /// <returns></returns>
        public static string GetProperty(long applicationId, string key)
        {
            return GetProperty(applicationId, 0, key, string.Empty);
        }

        /// <summary>
        /// Returns all the properties, bound to this application, and it's corresponding default properties (OBSOLETE)
        /// </summary>
        /// <param name="applicationId">Application ID</param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        /// <returns></returns>
        public static DataSet GetAllProperties(long applicationId, string mainConnectionString)
        {
            // Unlike GetProperties, this calls the APPS20_1 procedure. Going by bridator summary,
            // the resulting DataSet also includes the default properties that belong to the
            // application.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS20_1_GetProperties", parameters);
            else
                return SqlHelper.ExecuteDataset(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS20_1_GetProperties", parameters);
        }

        /// <summary>
        /// Returns all the properties, bound to this application, and it's corresponding default properties (OBSOLETE)
        /// </summary>
        /// <param name="applicationId">Application ID</param>
        /// <returns></returns>
        public static DataSet GetAllProperties(long applicationId)
        {
            return GetAllProperties(applicationId, string.Empty);
        }

        /// <summary>
        /// Returns all the properties of a specific application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="mainConnectionString"></param>
        /// <returns></returns>
        public static DataSet GetProperties(long applicationId, string mainConnectionString)
        {
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS_GetProperties", parameters);
            else
                return SqlHelper.ExecuteDataset(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS_GetProperties", parameters);
        }

        /// <summary>
        /// Returns all the properties of a specific application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <returns></returns>
        public static DataSet GetProperties(long applicationId)
        {
            return GetProperties(applicationId, string.Empty);
        }

        /// <summary>
        /// Sets the value of a specific property of a specific application, for a specific program in a specific channel (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="channelId"></param>
        /// <param name="key">If this matches a key, the property corresponding to this key will be updated. If this doesn't exist, a new Key will be formed.</param>
        /// <param name="propertyValue">The new value of the property that is set</param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        public static void SetProperty(long applicationId, long programId, long channelId, string key, string propertyValue, string mainConnectionString)
        {
            // With a null or empty key the method returns silently and writes nothing, so no
            // exception tells the caller the call was skipped.
            if (key == null || key.Length == 0)
                return;

            // Ids of 0 become NULL in the same way as in GetProperty, so a value written with 0 is
            // stored at the broader level, not under an id of 0.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId),
				programId != 0 ? SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId) : SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 0, DBNull.Value),
                channelId != 0 ? SqlHelper.MakeParam("@ChannelID", SqlDbType.BigInt, 8, channelId) : SqlHelper.MakeParam("@ChannelID", SqlDbType.BigInt, 0, DBNull.Value),
				SqlHelper.MakeParam("@Key", SqlDbType.VarChar, key.Length+1, key),
				propertyValue != null? SqlHelper.MakeParam("@Value", SqlDbType.VarChar, propertyValue.Length+1, propertyValue) : SqlHelper.MakeParam("@Value", SqlDbType.VarChar, 0, DBNull.Value)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS20_1_SetProperty", parameters);
            else
                SqlHelper.ExecuteNonQuery(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS20_1_SetProperty", parameters);
        }

        /// <summary>
        /// Sets the value of a specific property of a specific application, for a specific program (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="key">If this matches a key, the property corresponding to this key will be updated. If this doesn't exist, a new Key will be formed.</param>
        /// <param name="propertyValue">The new value of the property that is set</param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        public static void SetProperty(long applicationId, long programId, string key, string propertyValue, string mainConnectionString)
        {
            if (key == null || key.Length == 0)
                return;

            // This four-entry form has no @ChannelID and calls the APPS procedure rather than the
            // APPS20_1 one.
            SqlParameter[] parameters = {
				SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId),
				programId != 0 ? SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId) : SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 0, DBNull.Value),
				SqlHelper.MakeParam("@Key", SqlDbType.VarChar, key.Length+1, key),
				propertyValue != null? SqlHelper.MakeParam("@Value", SqlDbType.VarChar, propertyValue.Length+1, propertyValue) : SqlHelper.MakeParam("@Value", SqlDbType.VarChar, 0, DBNull.Value)
			};

            if (string.IsNullOrEmpty(mainConnectionString))
                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.APPS_SetProperty", parameters);
            else
                SqlHelper.ExecuteNonQuery(mainConnectionString, CommandType.StoredProcedure, "dbo.APPS_SetProperty", parameters);
        }

        /// <summary>
        /// Sets the value of a specific property of a specific application, for a specific program (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="programId"></param>
        /// <param name="key">If this matches a key, the property corresponding to this key will be updated. If this doesn't exist, a new Key will be formed.</param>
        /// <param name="propertyValue">The new value of the property that is set</param>
        public static void SetProperty(long applicationId, long programId, string key, string propertyValue)
        {
            SetProperty(applicationId, programId, key, propertyValue, string.Empty);
        }

        /// <summary>
        /// Sets the value of a specific property of a specific application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="key">If this matches a key, the property corresponding to this key will be updated. If this doesn't exist, a new Key will be formed.</param>
        /// <param name="propertyValue">The new value of the property that is set</param>
        /// <param name="mainConnectionString">The optional ConnectionString of Application Management of the solution if there is one defined.</param>
        public static void SetProperty(long applicationId, string key, string propertyValue, string mainConnectionString)
        {
            // Passing 0 as the program id stores the property at application level, with
            // @ProgramID set to NULL.
            SetProperty(applicationId, 0, key, propertyValue, mainConnectionString);
        }

        /// <summary>
        /// Sets the value of a specific property of a specific application (OBSOLETE)
        /// </summary>
        /// <param name="applicationId"></param>
        /// <param name="key">If this matches a key, the property corresponding to this key will be updated. If this doesn't exist, a new Key will be formed.</param>
        /// <param name="propertyValue">The new value of the property that is set</param>
        public static void SetProperty(long applicationId, string key, string propertyValue)
        {
            SetProperty(applicationId, 0, key, propertyValue, string.Empty);
        }
    }
}
