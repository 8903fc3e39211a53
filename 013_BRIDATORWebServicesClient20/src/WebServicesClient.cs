using System;
using System.Xml;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.Xml.Xsl;
using System.Xml.Linq;

namespace BRIDATOR.WebServices.Client_2_0
{
    /// <summary>
    /// Event handler delegate for sending progress while processing results.
    /// </summary>
    public delegate void ProcessResultEventHandler(object sender, ProcessResultEventArgs e);

    /// <summary>
    /// Client class provides methods for communicating with the assessment
    /// web services.
    /// </summary>
    public class WebServicesClient
    {
        private string _code = "";
        private string _server = "";
        private long _userId;
        private bool _error;
        private long _errorCode;
        private string _errorSource = "";
        private string _errorDescription = "";

        /// <summary>
        /// Gets a value indicating whether an error occurred during the most
        /// recent call.
        /// </summary>
        /// <value>
        /// If an error occurred, true; otherwise, false.
        /// </value>
        public bool ErrorOccurred
        {
            get { return this._error; }
        }

        /// <summary>
        /// Gets the error code.
        /// </summary>
        /// <value>The error code returned by the service (0 if the error did not originate with the service).</value>
        public long ErrorCode
        {
            get { return this._errorCode; }
        }

        /// <summary>
        /// Gets the error source.
        /// </summary>
        /// <value>The error source.</value>
        public string ErrorSource
        {
            get { return this._errorSource; }
        }

        /// <summary>
        /// Gets the error description.
        /// </summary>
        /// <value>The error description.</value>
        public string ErrorDescription
        {
            get { return this._errorDescription; }
        }

        /// <summary>
        /// Occurs when result is processed.
        /// </summary>
        public event ProcessResultEventHandler ProcessResult;

        /// <summary>
        /// Called when result is processed.
        /// </summary>
        /// <param name="e">The instance containing the event data.</param>
        protected virtual void OnProcessResult(ProcessResultEventArgs e)
        {
            // We'll copy the event to avoid any race conditions.
            ProcessResultEventHandler temp = ProcessResult;

            // check to see if there are any listeners for the event
            if (temp != null)
            {
                temp(this, e);
            }
        }

        /// <summary>
        /// Checks login credentials to see if user is logged in.
        /// </summary>
        /// <returns></returns>
        private bool CheckLogin()
        {
            // check for login info
            if (this._userId == 0 || string.IsNullOrEmpty(this._code) || string.IsNullOrEmpty(this._server))
            {
                // not logged in
                this._error = true;
                // 407 is a client-side code set without any request being made. The source
                // "Client" marks that it did not come from the service.
                this._errorCode = (long)ResponseCode.UserNotValid;
                this._errorDescription = "Not logged in.";
                this._errorSource = "Client";
                return false;
            }
            else
            {
                // logged in
                return true;
            }
        }

        /// <summary>
        /// Resets the error info.
        /// </summary>
        private void ResetErrorInfo()
        {
            // reset error info
            this._error = false;
            this._errorCode = 0;
            this._errorSource = "";
            this._errorDescription = "";
        }

        #region Webservices
        /// <summary>
        /// Logs the user into retrieve results from the web services, call this prior to all other functions
        /// </summary>
        /// <param name="server">Server domain name (http://[domain name])</param>
        /// <param name="userName">User Name</param>
        /// <param name="password">Password</param>
        /// <returns>Status, 0=success, 1=server issue, 2-999=user related issue</returns>
        public long Login(string server, string userName, string password)
        {
            // reset error info
            ResetErrorInfo();
            long status = 0;
            // Any earlier session is dropped before the request. A failed login therefore also
            // leaves the client logged out.
            this._userId = 0;
            this._code = "";
            this._server = "";
            string response = "";
            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("username", userName);
                fields.Add("password", password);

                // call service
                ResponseCode resultCode = Service.RequestService(server, "User/Login", fields, ref response, ref _errorSource, ref _errorDescription);
                // ErrorCode holds the ResponseCode as a number, so it changes whenever a request
                // completes, not only when the request fails.
                this._errorCode = (long)resultCode;
                // A successful call with a non-zero Status is not flagged as an error. The caller
                // must check the returned status.
                if (resultCode == ResponseCode.Success)
                {
                    // parse xml
                    XmlReader reader = XmlReader.Create(new StringReader(response));
                    // XmlReader only moves forward, so Status, UserID and Code must be read in the
                    // order they appear in the reply. A missing element makes the following read
                    // throw.
                    reader.ReadToFollowing("Status");
                    status = reader.ReadElementContentAsInt();

                    // if success
                    if (status == 0)
                    {
                        // set user id and code
                        reader.ReadToFollowing("UserID");
                        this._userId = reader.ReadElementContentAsLong();
                        reader.ReadToFollowing("Code");
                        this._code = reader.ReadElementContentAsString();
                        // The server is stored only after a complete parse, so every session field
                        // is set together or not at all.
                        this._server = server;
                    }

                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.Login";
                this._errorDescription = ex.Message;
            }

            // If the call fails or throws, status stays 0 while ErrorOccurred is true. For that
            // reason, 0 alone does not prove the login worked.
            return status;
        }

        /// <summary>
        /// Logs out the user.
        /// </summary>
        public void Logout()
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "User/Logout", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                // Session data is cleared only when the service confirms the logout. After a
                // failure the client still counts as logged in.
                if (resultCode == ResponseCode.Success)
                {
                    // clear login info
                    this._userId = 0;
                    this._code = "";
                    this._server = "";

                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.Logout";
                this._errorDescription = ex.Message;
            }
        }

        /// <summary>
        /// Gets the Programs that the currently logged in user has access to
        /// </summary>
        /// <param name="vendorId">Vendor ID (filter)</param>
        /// <param name="programId">Program ID (filter)</param>
        /// <returns>An XML list of Programs</returns>
        public string QueryPrograms(long vendorId = 0, long programId = 0)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                // Unlike the result queries, zero filters are sent as "0" rather than as an empty
                // value.
                fields.Add("vendorid", vendorId.ToString());
                fields.Add("programid", programId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "User/QueryPrograms", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryPrograms";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Gets the Vendors that the currently logged in user has access to
        /// </summary>
        /// <param name="vendorId">Vendor ID (filter)</param>
        /// <returns>An XML list of Vendors</returns>
        public string QueryVendors(long vendorId = 0)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("vendorid", vendorId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "User/QueryVendors", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryVendors";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Queries the number results.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="resultId">The result id.</param>
        /// <param name="startingPoint">The starting point.</param>
        /// <param name="number">The number.</param>
        /// <param name="startDate">The start date.</param>
        /// <param name="endDate">The end date.</param>
        /// <param name="centerId">The center id.</param>
        /// <param name="testId">The test id.</param>
        /// <param name="formId">The form id.</param>
        /// <param name="candidateId">The candidate id.</param>
        /// <param name="includeDemo">if set to <c>true</c> [include demo].</param>
        /// <param name="completed">The completed.</param>
        /// <param name="processOnly">if set to <c>true</c> [process only].</param>
        /// <param name="cohortId">The cohort id.</param>
        /// <param name="equated">if set to <c>true</c> [equated].</param>
        /// <returns></returns>
        public long QueryNumResults(long programId, string resultId = "", long startingPoint = 0, long number = 0, DateTime? startDate = null, DateTime? endDate = null, long centerId = 0, long testId = 0, long formId = 0, long candidateId = 0, bool includeDemo = false, int completed = -1, bool processOnly = false, string cohortId = "", bool equated = false)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";
            long count = 0;

            // check login
            if (!CheckLogin())
                return count;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                // Zero is sent as an empty value, so 0 means "no filter" for each of these ids.
                // Unlike QueryResults, this applies to programid as well.
                fields.Add("programid", (programId == 0 ? "" : programId.ToString()));
                fields.Add("resultids", resultId);
                fields.Add("cohortids", cohortId);
                fields.Add("startingpoint", (startingPoint == 0 ? "" : startingPoint.ToString()));
                fields.Add("number", (number == 0 ? "" : number.ToString()));
                // A nullable DateTime formats with the current culture here, so the text the
                // server receives depends on the machine's regional settings.
                fields.Add("startdate", (startDate == null ? "" : startDate.ToString()));
                fields.Add("enddate", (endDate == null ? "" : endDate.ToString()));
                fields.Add("centerid", (centerId == 0 ? "" : centerId.ToString()));
                fields.Add("testid", (testId == 0 ? "" : testId.ToString()));
                fields.Add("formid", (formId == 0 ? "" : formId.ToString()));
                fields.Add("candidateid", (candidateId == 0 ? "" : candidateId.ToString()));
                fields.Add("includedemo", includeDemo.ToString());
                // The default of -1 is sent as is. It is passed through unchanged rather than
                // mapped to an empty value.
                fields.Add("completed", completed.ToString());
                fields.Add("processonly", processOnly.ToString());
                fields.Add("equated", equated.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Result/QueryNum", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // set results
                    count = Convert.ToInt64(response);

                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryNumResults";
                this._errorDescription = ex.Message;
            }
            return count;
        }

        /// <summary>
        /// Queries all results by Program/ResultId(s) or optionally by Program/Date(s), any or all scores can be filtered by the includeFlag
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="resultIdList">Comma separated list of Result IDs (filter)</param>
        /// <param name="startingPoint">Starting point (records to skip)</param>
        /// <param name="number">Number of records to return (filter)</param>
        /// <param name="startDate">Start Date (filter)</param>
        /// <param name="endDate">End Date (filter)</param>
        /// <param name="centerId">Center ID (filter)</param>
        /// <param name="testId">Test ID (filter)</param>
        /// <param name="formId">Form ID (filter)</param>
        /// <param name="candidateId">Candidate ID (filter)</param>
        /// <param name="includeDemo">True iff demo mode results should be included</param>
        /// <param name="includeFlag">Flag determining what is included in the results</param>
        /// <param name="rawData">Whether to include raw data options</param>
        /// <param name="processOnly">Whether to return only those results ready to process</param>
        /// <param name="cohortIdList">Comma separated list of Cohort IDs (filter)</param>
        /// <param name="equated">If true, query will return both equated and non-equated data.</param>
        /// <returns>An XML list of Results</returns>        
        public string QueryResults(long programId, string resultIdList = "", long startingPoint = 0, long number = 0, DateTime? startDate = null, DateTime? endDate = null, long centerId = 0, long testId = 0, long formId = 0, long candidateId = 0, bool includeDemo = false, int completed = -1, ResultInclusionFlags includeFlag = ResultInclusionFlags.None, bool rawData = false, bool processOnly = false, string cohortIdList = "", bool equated = false)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";
            StringBuilder results = new StringBuilder();

            // check login
            if (!CheckLogin())
                return results.ToString();

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                // Here the program id is always sent as a number, even when it is 0.
                fields.Add("programid", programId.ToString());
                fields.Add("resultids", resultIdList);
                fields.Add("cohortids", cohortIdList);
                fields.Add("startingpoint", (startingPoint == 0 ? "" : startingPoint.ToString()));
                fields.Add("number", (number == 0 ? "" : number.ToString()));
                fields.Add("startdate", (startDate == null ? "" : startDate.ToString()));
                fields.Add("enddate", (endDate == null ? "" : endDate.ToString()));
                fields.Add("centerid", (centerId == 0 ? "" : centerId.ToString()));
                fields.Add("testid", (testId == 0 ? "" : testId.ToString()));
                fields.Add("formid", (formId == 0 ? "" : formId.ToString()));
                fields.Add("candidateid", (candidateId == 0 ? "" : candidateId.ToString()));
                fields.Add("includedemo", includeDemo.ToString());
                fields.Add("completed", completed.ToString());
                fields.Add("processonly", processOnly.ToString());
                fields.Add("equated", equated.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Result/QueryIds", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return results.ToString();
                }

                // parse xml
                XmlDocument xmlIds = new XmlDocument();
                xmlIds.LoadXml(response);
                long resultNum = 0;
                // Counts the children of the document's first node, so the id list must be the
                // first node in the reply. The count is taken before the loop so every event
                // reports the same total.
                long total = xmlIds.FirstChild.ChildNodes.Count;

                // build list of results
                results.Append("<Results>");
                foreach (XmlNode node in xmlIds.FirstChild.ChildNodes)
                {
                    // incremement number of results downloaded
                    ++resultNum;

                    // call service
                    response = "";
                    string resultId = node.InnerText;
                    // The dictionary is reused for each request. Clear is required because
                    // Dictionary.Add throws on a key that is already present, and that exception
                    // would end the whole loop through the catch.
                    fields.Clear();
                    fields.Add("userid", this._userId.ToString());
                    fields.Add("code", this._code);
                    fields.Add("programid", programId.ToString());
                    // The flag enum is sent as its integer value, so combined flags arrive as a
                    // single number.
                    fields.Add("includeflag", ((int)includeFlag).ToString());
                    fields.Add("rawdata", rawData.ToString());
                    fields.Add("resultid", resultId);
                    resultCode = Service.RequestService(this._server, "Result/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                    this._errorCode = (long)resultCode;
                    // A failed fetch is skipped and the loop moves on. After the loop,
                    // ErrorOccurred and ErrorCode describe only the last request made, so an
                    // earlier failure can be hidden by a later success.
                    if (resultCode == ResponseCode.Success)
                    {
                        // add result to list
                        results.Append(response);

                        // success
                        this._error = false;

                        // raise process result event
                        ProcessResultEventArgs evt = new ProcessResultEventArgs(resultId, resultNum, total);
                        // The event is raised only for results that were downloaded and appended,
                        // in the order of the id list.
                        this.OnProcessResult(evt);
                    }
                    else
                    {
                        // error
                        this._error = true;
                    }
                }
                // The closing tag is written only when the loop finishes. If an exception escapes
                // the loop, the returned text is the partial, unclosed list built so far.
                results.Append("</Results>");
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryResults";
                this._errorDescription = ex.Message;
            }
            return results.ToString();
        }

        public string QueryResultsByProgramRegistrationId(long programId, string programRegistrationIdList = "", int completed = -1, ResultInclusionFlags includeFlag = ResultInclusionFlags.None)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";
            StringBuilder results = new StringBuilder();

            // check login
            if (!CheckLogin())
                return results.ToString();

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("programregistrationids", programRegistrationIdList);
                fields.Add("completed", completed.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Result/QueryByProgramRegistrationId", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    // The method returns without the list wrapper, so the caller receives an empty
                    // string rather than an empty Results element.
                    return results.ToString();
                }

                // parse xml
                XmlDocument xmlIds = new XmlDocument();
                xmlIds.LoadXml(response);
                long resultNum = 0;
                // As in QueryResults, the total counts the children of the reply's first node.
                long total = xmlIds.FirstChild.ChildNodes.Count;

                // build list of results
                results.Append("<Results>");
                foreach (XmlNode node in xmlIds.FirstChild.ChildNodes)
                {
                    // incremement number of results downloaded
                    ++resultNum;

                    // call service
                    response = "";
                    string resultId = node.InnerText;
                    fields.Clear();
                    fields.Add("userid", this._userId.ToString());
                    fields.Add("code", this._code);
                    fields.Add("programid", programId.ToString());
                    fields.Add("includeflag", ((int)includeFlag).ToString());
                    // Raw data is never requested by this method.
                    fields.Add("rawdata", "false");
                    fields.Add("resultid", resultId);
                    resultCode = Service.RequestService(this._server, "Result/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                    this._errorCode = (long)resultCode;
                    if (resultCode == ResponseCode.Success)
                    {
                        // add result to list
                        results.Append(response);

                        // success
                        this._error = false;

                        // raise process result event
                        ProcessResultEventArgs evt = new ProcessResultEventArgs(resultId, resultNum, total);
                        this.OnProcessResult(evt);
                    }
                    else
                    {
                        // error
                        this._error = true;
                    }
                }
                results.Append("</Results>");
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryResultsByProgramRegistrationId";
                this._errorDescription = ex.Message;
            }
            return results.ToString();
        }

        /// <summary>
        /// Queries all results by Program/ResultId(s) or optionally by Program/Date(s) and then 
        /// transforms the results based on program configuration
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="resultIdList">Comma separated list of Result IDs (filter)</param>
        /// <param name="startingPoint">Starting point (records to skip)</param>
        /// <param name="number">Number of records to return (filter)</param>
        /// <param name="startDate">Start Date (filter)</param>
        /// <param name="endDate">End Date (filter)</param>
        /// <param name="centerId">Center ID (filter)</param>
        /// <param name="testId">Test ID (filter)</param>
        /// <param name="formId">Form ID (filter)</param>
        /// <param name="candidateId">Candidate ID (filter)</param>
        /// <param name="includeDemo">True iff demo mode results should be included</param>
        /// <param name="includeFlag">Flag determining what is included in the results</param>
        /// <param name="processOnly">Whether to return only results ready to process</param>
        /// <param name="cohortIdList">Comma separated list of Cohort IDs (filter)</param>
        /// <param name="equated">If true, query will return both equated and non-equated data.</param>
        /// <returns>An XML list of Transformed Results</returns>
        public string QueryProgramResults(long programId, string resultIdList = "", long startingPoint = 0, long number = 0, DateTime? startDate = null, DateTime? endDate = null, long centerId = 0, long testId = 0, long formId = 0, long candidateId = 0, bool includeDemo = false, int completed = -1, ResultInclusionFlags includeFlag = ResultInclusionFlags.None, bool processOnly = false, string cohortIdList = "", bool equated = false)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";
            StringBuilder sbResults = new StringBuilder();

            // check login
            if (!CheckLogin())
                return sbResults.ToString();

            try
            {
                Dictionary<string, string> fields = new Dictionary<string, string>();

                // call service and get transform
                fields.Clear();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                XslCompiledTransform xsl = new System.Xml.Xsl.XslCompiledTransform();

                // The stylesheet is fetched and compiled before any results are queried. A missing
                // or invalid transform therefore stops the call before any result downloads are
                // made.
                ResponseCode resultCode = Service.RequestService(this._server, "Result/QueryConfigurationXsl", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return string.Empty;
                }

                // ensure transform
                if (string.IsNullOrEmpty(response))
                {
                    // error
                    this._error = true;
                    this._errorSource = "Client";
                    this._errorDescription = "Transform not found.";
                    return string.Empty;
                }
                else
                {
                    // load xsl
                    XmlReader xslReader = XmlReader.Create(new StringReader(response));
                    // A stylesheet that does not compile throws here, and the method returns an
                    // empty string through the catch.
                    xsl.Load(xslReader);
                    xslReader.Close();
                }

                // call service to get xml
                fields.Clear();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("resultids", resultIdList);
                fields.Add("cohortids", cohortIdList);
                fields.Add("startingpoint", (startingPoint == 0 ? "" : startingPoint.ToString()));
                fields.Add("number", (number == 0 ? "" : number.ToString()));
                fields.Add("startdate", (startDate == null ? "" : startDate.ToString()));
                fields.Add("enddate", (endDate == null ? "" : endDate.ToString()));
                fields.Add("centerid", (centerId == 0 ? "" : centerId.ToString()));
                fields.Add("testid", (testId == 0 ? "" : testId.ToString()));
                fields.Add("formid", (formId == 0 ? "" : formId.ToString()));
                fields.Add("candidateid", (candidateId == 0 ? "" : candidateId.ToString()));
                fields.Add("includedemo", includeDemo.ToString());
                fields.Add("completed", completed.ToString());
                fields.Add("processonly", processOnly.ToString());
                fields.Add("equated", equated.ToString());
                resultCode = Service.RequestService(this._server, "Result/QueryIds", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return string.Empty;
                }

                // parse xml
                XmlDocument xmlIds = new XmlDocument();
                int total = 0;
                int resultNum = 0;
                xmlIds.LoadXml(response);
                // The total counts the children of the reply's first node, taken once before any
                // results are fetched.
                total = xmlIds.FirstChild.ChildNodes.Count;

                // build list of results
                sbResults.Append("<Results>");
                foreach (XmlNode node in xmlIds.FirstChild.ChildNodes)
                {
                    // incremement number of results downloaded
                    ++resultNum;

                    // call service
                    response = "";
                    string resultId = node.InnerText;
                    fields.Clear();
                    fields.Add("userid", this._userId.ToString());
                    fields.Add("code", this._code);
                    fields.Add("programid", programId.ToString());
                    fields.Add("includeflag", ((int)includeFlag).ToString());
                    // Boolean.ToString writes "False", so this literal is spelled the same way the
                    // other methods send the flag.
                    fields.Add("rawdata", "False");
                    fields.Add("resultid", resultId);
                    resultCode = Service.RequestService(this._server, "Result/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                    this._errorCode = (long)resultCode;
                    if (resultCode == ResponseCode.Success)
                    {
                        // add result to list
                        sbResults.Append(response);

                        // success
                        this._error = false;

                        // raise process result event
                        ProcessResultEventArgs evt = new ProcessResultEventArgs(resultId, resultNum, total);
                        this.OnProcessResult(evt);
                    }
                    else
                    {
                        // error
                        this._error = true;
                    }
                }
                sbResults.Append("</Results>");

                // transform xml
                StringBuilder sbOut = new StringBuilder();
                StringWriter sw = new StringWriter(sbOut);
                // The transform reads the whole accumulated result list from memory. Results whose
                // fetch failed are simply absent from the input.
                xsl.Transform(XmlReader.Create(new StringReader(sbResults.ToString())), null, sw);
                sw.Close();

                // Only the transformed output is returned. The raw result XML is never handed back
                // to the caller.
                return sbOut.ToString();
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryProgramResults";
                this._errorDescription = ex.Message;
                // Every failure path in this method returns string.Empty. ErrorOccurred is the way
                // to tell an error apart from an empty transform output.
                return string.Empty;
            }
        }

        /// <summary>
        /// Upload registration xml and check response to ensure import completed
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="registrationXml">Registration XML</param>
        /// <param name="returnXml">Return XML</param>
        /// <returns>True if the import completed, False for failure or upload error</returns>
        public bool UploadRegistrations(long programId, string registrationXml, ref string returnXml)
        {
            // reset error info
            ResetErrorInfo();
            // False is returned both for call failures and for uploads the server did not report
            // as ImportCompleted. Only the first kind sets ErrorOccurred.
            bool uploadResult = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return uploadResult;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("xml", registrationXml);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Registration/Upload", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                returnXml = response;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return uploadResult;
                }

                // check xml for ImportCompleted
                if (returnXml.StartsWith("<Upload><Status>ImportCompleted</Status>", StringComparison.OrdinalIgnoreCase))
                    uploadResult = true;
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.UploadRegistrations";
                this._errorDescription = ex.Message;
            }
            return uploadResult;
        }

        /// <summary>
        /// Retrieve information about the location of the currently logged in user
        /// </summary>
        /// <returns>An XML list of location information</returns>
        public string GetLocation()
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "User/Location", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.GetLocation";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Query tests
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="testId">Test ID</param>
        /// <param name="modifiedAfterDate">Last Modified Date</param>
        /// <returns>An XML list of tests</returns>
        public string QueryTests(long programId, long testId = 0, DateTime? modifiedAfterDate =  null)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("testid", testId.ToString());
                // A null date is sent as an empty value. Otherwise the date is formatted with the
                // current culture.
                fields.Add("modifiedafterdate", (modifiedAfterDate == null ? "" : modifiedAfterDate.ToString()));

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Test/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryTests";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Query forms
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="testId">Test ID</param>
        /// <param name="formIDs">Form ID(s)</param>
        /// <param name="modifiedAfterDate">Last Modified Date</param>
        /// <returns>An XML list of forms</returns>
        public string QueryForms(long programId, long testId = 0, string formIDs = "", DateTime? modifiedAfterDate = null)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("testid", testId.ToString());
                // The form ids are passed through as given. An empty string is sent as an empty
                // value.
                fields.Add("formids", formIDs);
                fields.Add("modifiedafterdate", (modifiedAfterDate == null ? "" : modifiedAfterDate.ToString()));

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Form/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryForms";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Query containers which are assessment assets including: Javascripts, Stylesheets, Images, and other assets
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <returns>An XML list of containers</returns>
        public string QueryContainers(long programId)
        {
            // reset error info
            ResetErrorInfo();
            string response = "";

            // check login
            if (!CheckLogin())
                return response;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Container/Query", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                }
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.QueryContainers";
                this._errorDescription = ex.Message;
            }
            return response;
        }

        /// <summary>
        /// Does test exist.
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="name">Test system name</param>
        /// <returns>True: the test SystemName exists for this program ID, False: the test SystemName does not exist for this program ID</returns>
        public bool TestExists(long programId, string name)
        {
            // reset error info
            ResetErrorInfo();
            bool exists = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return exists;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("name", name);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Test/Exists", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return exists;
                }

                // A reply other than "True" or "False" throws. The catch then returns false with
                // ErrorOccurred set, which separates it from a real "does not exist".
                exists = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.TestExists";
                this._errorDescription = ex.Message;
            }
            return exists;
        }

        /// <summary>
        /// Does form exist.
        /// </summary>
        /// <param name="programId">Program ID</param>
        /// <param name="name">Form system name</param>
        /// <returns>True: the form SystemName exists for this program ID, False: the form SystemName does not exist for this program ID</returns>
        public bool FormExists(long programId, string name)
        {
            // reset error info
            ResetErrorInfo();
            bool exists = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return exists;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("name", name);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Form/Exists", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return exists;
                }

                exists = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.FormExists";
                this._errorDescription = ex.Message;
            }
            return exists;
        }

        /// <summary>
        /// Creates the form.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="formXml">The form XML.</param>
        /// <returns></returns>
        public long CreateForm(long programId, string formXml)
        {
            // reset error info
            ResetErrorInfo();
            long formId = 0;
            string response = "";

            // check login
            if (!CheckLogin())
                return formId;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("formxml", formXml);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Form/Create", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return formId;
                }
                // The reply must be a plain integer. If it is not, 0 is returned with
                // ErrorOccurred set, so 0 means no form was created.
                formId = Convert.ToInt64(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.CreateForm";
                this._errorDescription = ex.Message;
            }
            return formId;
        }

        /// <summary>
        /// Updates the form.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="formXml">The form XML.</param>
        /// <returns></returns>
        public bool UpdateForm(long programId, string formXml)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("formxml", formXml);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Form/Update", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                // The server replies with "True" or "False". Any other text throws and the method
                // returns false with ErrorOccurred set.
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.UpdateForm";
                this._errorDescription = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Deletes the form.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="formId">The form id.</param>
        /// <returns></returns>
        public bool DeleteForm(long programId, long formId)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("formid", formId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Form/Delete", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                // Only "True" or "False" parse. Any other reply makes the method return false with
                // ErrorOccurred set.
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.DeleteForm";
                this._errorDescription = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Creates the test.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="testXml">The test XML.</param>
        /// <returns></returns>
        public long CreateTest(long programId, string testXml)
        {
            // reset error info
            ResetErrorInfo();
            long testId = 0;
            string response = "";

            // check login
            if (!CheckLogin())
                return testId;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("testxml", testXml);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Test/Create", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return testId;
                }
                // The reply must be a plain integer. If it is not, 0 is returned with
                // ErrorOccurred set, so 0 means no test was created.
                testId = Convert.ToInt64(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.CreateTest";
                this._errorDescription = ex.Message;
            }
            return testId;
        }

        /// <summary>
        /// Updates the test.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="testXml">The test XML.</param>
        /// <returns></returns>
        public bool UpdateTest(long programId, string testXml)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("testxml", testXml);

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Test/Update", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.UpdateTest";
                this._errorDescription = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Deletes the test.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="testId">The test id.</param>
        /// <returns></returns>
        public bool DeleteTest(long programId, long testId)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("testid", testId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Test/Delete", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.DeleteTest";
                this._errorDescription = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Deletes the container.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="containerId">The container id.</param>
        /// <returns></returns>
        public bool DeleteContainer(long programId, long containerId)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());
                fields.Add("containerid", containerId.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Container/Delete", fields, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.DeleteContainer";
                this._errorDescription = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Publishes the containers.
        /// </summary>
        /// <param name="programId">The program id.</param>
        /// <param name="containerXml">The container XML.</param>
        /// <returns></returns>
        public bool PublishContainers(long programId, string containerXml)
        {
            // reset error info
            ResetErrorInfo();
            bool result = false;
            string response = "";

            // check login
            if (!CheckLogin())
                return result;

            try
            {
                // define fields
                Dictionary<string, string> fields = new Dictionary<string, string>();
                fields.Add("userid", this._userId.ToString());
                fields.Add("code", this._code);
                fields.Add("programid", programId.ToString());

                // prepare files
                List<Service.FileUpload> files = new List<Service.FileUpload>();
                // The whole container XML is parsed up front. Malformed input throws before any
                // request is made.
                XElement xml = XElement.Parse(containerXml);
                foreach (XElement container in xml.Elements("Container"))
                {
                    // get container path
                    string containerPath = container.Element("Path").Value;

                    // create file
                    Service.FileUpload file = new Service.FileUpload
                    {
                        FormName = "container",
                        ContentType = "application/octet-stream",
                        FilePath = containerPath,
                        FileName = Path.GetFileName(containerPath)
                    };
                    files.Add(file);

                    // add file timestamp
                    if (container.Element("DateTime") == null || string.IsNullOrEmpty(container.Element("DateTime").Value))
                    {
                        // add timestamp
                        container.SetElementValue("DateTime", File.GetLastWriteTime(container.Element("Path").Value).ToString("s"));
                    }
                }
                // The XML is serialized after the loop so that the timestamps added above are
                // included in what is sent.
                fields.Add("containerxml", xml.ToString());

                // call service
                ResponseCode resultCode = Service.RequestService(this._server, "Container/Publish", fields, files, ref response, ref _errorSource, ref _errorDescription);
                this._errorCode = (long)resultCode;
                if (resultCode == ResponseCode.Success)
                {
                    // success
                    this._error = false;
                }
                else
                {
                    // error
                    this._error = true;
                    return result;
                }
                // Convert.ToBoolean accepts only "True" or "False", in any case. Any other reply
                // throws and is reported through the catch.
                result = Convert.ToBoolean(response);
            }
            catch (Exception ex)
            {
                // error
                this._error = true;
                this._errorSource = "Client.PublishContainers";
                this._errorDescription = ex.Message;
            }
            return result;
        }
        #endregion
    }
}
