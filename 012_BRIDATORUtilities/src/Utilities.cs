/*
 * Provides decimal rounding helpers, database logging with email notification, and a scheme of
 * short-lived codes. BRIDATORMath rounds half away from zero by scaling by powers of ten and
 * truncating through Int64. Logs writes each entry through dbo.LOGS_AddLog. For errors and
 * statuses it then asks a stored procedure for recipients, sends mail through Email and, when
 * recipients came back, runs a second procedure. Security builds a code from three strings, two
 * numbers and five factors, prefixed with the local year, day of year, hour and minute, then XOR-
 * and ALP-encrypted; ValidateCode rebuilds it and compares the numeric part, then the timestamps.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Text;
using System.Globalization;

using BRIDATOR.Data;
using BRIDATOR.Configuration;

namespace BRIDATOR.Utilities
{
    /// <summary>
    /// Static rounding helpers; every overload funnels into the double or decimal version with an
    /// explicit number of decimal places.
    /// </summary>
    public class BRIDATORMath
    {

        /// <summary>
        /// Rounds to a whole number, e.g. 2.5f gives 3 and -2.5f gives -3.
        /// </summary>
        public static float Round(float numToRound)
        {
            return Round(numToRound, 0);
        }

        /// <summary>
        /// Converts to decimal so the repeated multiply and divide by ten is done in exact decimal
        /// arithmetic, then narrows back to float.
        /// </summary>
        public static float Round(float numToRound, int numOfDec)
        {
            return (float)Round((decimal)numToRound, numOfDec);
        }

        public static double Round(double numToRound)
        {
            return Round(numToRound, 0);
        }

        /// <summary>
        /// Scales up by 10^numOfDec, shifts by half toward the sign, truncates, then scales back.
        /// Example Round(2.345, 2): 234.5, plus 0.5 is 235.0, truncated to 235, divided twice by
        /// ten gives about 2.35. The final divisions are in binary floating point, so results can
        /// carry tiny representation error.
        /// </summary>
        public static double Round(double numToRound, int numOfDec)
        {
            // Negative places are rejected here, so the scaling loops never run backwards.
            if (numOfDec < 0) throw new System.ArgumentException("BRIDATORNetLib.Math.Round: Number of decimal places must be 0 or greater.");

            double Result = numToRound;

            for (int I = 0; I < numOfDec; I++)
            {
                Result = Result * 10;
            }
            // Adding or subtracting 0.5 before a truncating cast yields half-away-from-zero
            // rounding, e.g. -1.5 becomes -2.0 and truncates to -2.
            if (Result < 0) Result -= 0.5F;
            else Result += 0.5F;

            // The Int64 cast truncates toward zero and drops the fraction; it also bounds how
            // large a scaled value can be.
            Result = (Int64)Result;

            for (int I = 0; I < numOfDec; I++)
            {
                Result = Result / 10;
            }
            return Result;
        }

        public static decimal Round(decimal numToRound)
        {
            return Round(numToRound, 0);
        }

        /// <summary>
        /// Same algorithm in decimal, so Round(1.005M, 2) gives exactly 1.01 (100.5 + 0.5 = 101,
        /// then /100). The decimal-to-Int64 cast throws OverflowException when the scaled value
        /// lies outside the Int64 range.
        /// </summary>
        public static decimal Round(decimal numToRound, int numOfDec)
        {
            if (numOfDec < 0) throw new System.ArgumentException("BRIDATORNetLib.Math.Round: Number of decimal places must be 0 or greater.");

            decimal Result = numToRound;

            for (int I = 0; I < numOfDec; I++)
            {
                Result = Result * 10;
            }
            if (Result < 0) Result -= 0.5M;
            else Result += 0.5M;

            Result = (Int64)Result;

            for (int I = 0; I < numOfDec; I++)
            {
                Result = Result / 10;
            }
            return Result;
        }
    }

    /// <summary>
    /// Several function to write logs in the database
    /// </summary>
    public class Logs
    {

        /// <summary>
        /// Shared writer for every log entry. Callers choose the type: 0 from the public Log, 1
        /// from LogStatus, 2 from LogError. Zero program id or code, and null or empty summary or
        /// detail, are sent as DBNull so the row stores NULL. applicationId is always passed as
        /// given, even when it is zero.
        /// </summary>
        private static void Log(
            long programId,
            long applicationId,
            long code,
            string summary,
            string detail,
            short type)
        {
            SqlParameter[] arrParams = new SqlParameter[6];

            arrParams[0] = SqlHelper.MakeParam("@ApplicationId", SqlDbType.BigInt, 8, applicationId);
            arrParams[1] = SqlHelper.MakeParam("@Type", SqlDbType.SmallInt, 2, type);

            if (programId != 0)
            {
                arrParams[2] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, programId);
            }
            else
            {
                arrParams[2] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, DBNull.Value);
            }
            if (code != 0)
            {
                arrParams[3] = SqlHelper.MakeParam("@Code", SqlDbType.BigInt, 8, code);
            }
            else
            {
                arrParams[3] = SqlHelper.MakeParam("@Code", SqlDbType.BigInt, 8, DBNull.Value);
            }
            // The declared size is the text length plus one, so the parameter never truncates the
            // summary.
            if (summary != null && summary.Length > 0)
            {
                arrParams[4] = SqlHelper.MakeParam("@Summary", SqlDbType.VarChar, summary.Length + 1, summary);
            }
            else
            {
                arrParams[4] = SqlHelper.MakeParam("@Summary", SqlDbType.VarChar, 0, DBNull.Value);
            }
            if (detail != null && detail.Length > 0)
            {
                arrParams[5] = SqlHelper.MakeParam("@Detail", SqlDbType.NText, detail.Length + 1, detail);
            }
            else
            {
                arrParams[5] = SqlHelper.MakeParam("@Detail", SqlDbType.NText, 0, DBNull.Value);
            }

            // Any SQL or configuration exception propagates to the caller; nothing is caught here.
            SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.LOGS_AddLog", arrParams);
        }

        /// <summary>
        /// Query error logs for a specific report date
        /// </summary>
        public static DataSet QueryErrorLogs(long programId, long applicationId, System.DateTime reportDate)
        {
            // A zero program or application id is sent as DBNull rather than 0. Only the date is
            // always a concrete value.
            SqlParameter[] arrParams = new SqlParameter[3];

            if (programId != 0)
            {
                arrParams[0] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, programId);
            }
            else
            {
                arrParams[0] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, DBNull.Value);
            }
            if (applicationId != 0)
            {
                arrParams[1] = SqlHelper.MakeParam("@ApplicationId", SqlDbType.BigInt, 8, applicationId);
            }
            else
            {
                arrParams[1] = SqlHelper.MakeParam("@ApplicationId", SqlDbType.BigInt, 8, DBNull.Value);
            }
            arrParams[2] = SqlHelper.MakeParam("@ReportDate", SqlDbType.DateTime, 8, reportDate);

            return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.LOGS_QueryErrorLogs", arrParams);
        }

        /// <summary>
        /// Query error logs for today
        /// </summary>
        public static DataSet QueryErrorLogs(long programId, long applicationId)
        {
            // Uses the local date at midnight from DateTime.Today.
            return QueryErrorLogs(programId, applicationId, System.DateTime.Today);
        }

        /// <summary>
        /// Query error logs for today
        /// </summary>
        public static DataSet QueryErrorLogs(long programId)
        {
            // Passes 0 for the application, which the main overload turns into DBNull.
            return QueryErrorLogs(programId, 0, System.DateTime.Today);
        }

        /// <summary>
        /// Query error logs for today
        /// </summary>
        public static DataSet QueryErrorLogs()
        {
            // Both ids become DBNull; only the date is sent as a value.
            return QueryErrorLogs(0, 0, System.DateTime.Today);
        }

        public static void Log(
            long programId,
            long applicationId,
            long code,
            string summary,
            string detail)
        {
            // Plain entries are written with type 0 and trigger no email.
            Log(programId, applicationId, code, summary, detail, 0);
        }

        /// <summary>
        /// Writes the type-2 log row first, so the entry exists even if the recipient lookup, the
        /// email or the follow-up procedure throws afterwards.
        /// </summary>
        public static void LogError(
            long programId,
            long applicationId,
            long errorCode,
            string errorSummary,
            string errorDetail)
        {
            Log(programId, applicationId, errorCode, errorSummary, errorDetail, 2);

            SqlParameter[] arrParams = new SqlParameter[4];
            SqlParameter[] arrParams2 = new SqlParameter[3];

            string emailTo = string.Empty;

            try
            {
                arrParams[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, programId);
                arrParams[1] = SqlHelper.MakeParam("@iApplicationID", SqlDbType.BigInt, 8, applicationId);
                arrParams[2] = SqlHelper.MakeParam("@iErrorCode", SqlDbType.BigInt, 8, errorCode);
                // Output parameter of up to 1000 characters; the empty initial value only seeds
                // the parameter before the procedure sets it.
                arrParams[3] = SqlHelper.MakeParam("@oEmailTo", SqlDbType.VarChar, 1000, emailTo);
                arrParams[3].Direction = ParameterDirection.Output;

                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "Email10_1_GetEmailToByError", arrParams);

                // A DBNull output becomes an empty string through ToString, which selects the
                // branch without an explicit address.
                emailTo = arrParams[3].Value.ToString();

                if (string.IsNullOrEmpty(emailTo))
                {
                    Email.SendError(programId, applicationId, errorSummary, errorDetail);
                }
                else
                {
                    // The follow-up procedure below runs only after Email.SendError returns, so a
                    // failed send skips it.
                    Email.SendError(programId, applicationId, errorSummary, errorDetail, emailTo);

                    arrParams2[0] = SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId);
                    arrParams2[1] = SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId);
                    arrParams2[2] = SqlHelper.MakeParam("@ErrorCode", SqlDbType.BigInt, 8, errorCode);

                    SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "bridator_updEmailErrorByProgramIDApplicationIDErrorCode", arrParams2);
                }
            }
            catch
            {
                // Rethrows unchanged with the original stack trace, so callers see the first
                // failing step while the log row stays written.
                throw;
            }
        }

        /// <summary>
        /// Mirrors LogError with type 1 and the status-specific recipient and follow-up procedures.
        /// The log row is written before any email work.
        /// </summary>
        public static void LogStatus(
            long programId,
            long applicationId,
            long statusCode,
            string statusSummary,
            string statusDetail)
        {
            Log(programId, applicationId, statusCode, statusSummary, statusDetail, 1);

            SqlParameter[] arrParams = new SqlParameter[4];
            SqlParameter[] arrParams2 = new SqlParameter[3];

            string emailTo = string.Empty;

            try
            {
                arrParams[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, programId);
                arrParams[1] = SqlHelper.MakeParam("@iApplicationID", SqlDbType.BigInt, 8, applicationId);
                arrParams[2] = SqlHelper.MakeParam("@iStatusCode", SqlDbType.BigInt, 8, statusCode);
                arrParams[3] = SqlHelper.MakeParam("@oEmailTo", SqlDbType.VarChar, 1000, emailTo);
                arrParams[3].Direction = ParameterDirection.Output;

                SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "Email10_1_GetEmailToByStatus", arrParams);

                // As in LogError, DBNull turns into an empty string here and routes to the
                // overload without an address.
                emailTo = arrParams[3].Value.ToString();

                if (string.IsNullOrEmpty(emailTo))
                {
                    Email.SendStatus(programId, applicationId, statusSummary, statusDetail);
                }
                else
                {
                    Email.SendStatus(programId, applicationId, statusSummary, statusDetail, emailTo);

                    arrParams2[0] = SqlHelper.MakeParam("@ProgramID", SqlDbType.BigInt, 8, programId);
                    arrParams2[1] = SqlHelper.MakeParam("@ApplicationID", SqlDbType.BigInt, 8, applicationId);
                    arrParams2[2] = SqlHelper.MakeParam("@StatusCode", SqlDbType.BigInt, 8, statusCode);

                    SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "bridator_updEmailStatusByProgramIDApplicationIDStatusCode", arrParams2);
                }
            }
            catch
            {
                throw;
            }
        }
    }

    /// <summary>
    /// Stateful helper: set the strings, numbers, factors and key through properties before calling
    /// GenerateCode or ValidateCode. ValidateCode also toggles private flags and overwrites the
    /// error fields, so one instance holds the result of the last validation only.
    /// </summary>
    public class Security
    {
        /// <summary>
        /// The five factors weight the three string sums and the two numbers; all start at 1.
        /// </summary>
        private double mdblFactor1 = 1;
        private double mdblFactor2 = 1;
        private double mdblFactor3 = 1;
        private double mdblFactor4 = 1;
        private double mdblFactor5 = 1;
        private string mstrValue1 = string.Empty;
        private string mstrValue2 = string.Empty;
        private string mstrValue3 = string.Empty;
        private double mdblNumber1 = 1;
        private double mdblNumber2 = 1;
        /// <summary>
        /// Key for the XOR step; the generating and validating sides must use the same value or the
        /// numeric parts will not match.
        /// </summary>
        private string mstrEncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER";
        private string mstrErrDescription = string.Empty;
        /// <summary>
        /// Set only by ValidateCode: 0 success, 1 time window exceeded, 2 invalid code.
        /// </summary>
        private long mlngErrCode = 0;
        /// <summary>
        /// True only while ValidateCode calls GenerateCode; it lets GenerateCode record in
        /// mblnPossibleOldCode whether the two rounding methods disagreed.
        /// </summary>
        private bool mblnCheckOldCode = false;
        private bool mblnPossibleOldCode = false;

        public double Factor1
        {
            get { return mdblFactor1; }
            set { mdblFactor1 = value; }
        }

        public double Factor2
        {
            get { return mdblFactor2; }
            set { mdblFactor2 = value; }
        }

        public double Factor3
        {
            get { return mdblFactor3; }
            set { mdblFactor3 = value; }
        }

        public double Factor4
        {
            get { return mdblFactor4; }
            set { mdblFactor4 = value; }
        }

        public double Factor5
        {
            get { return mdblFactor5; }
            set { mdblFactor5 = value; }
        }

        public string string1
        {
            get { return mstrValue1; }
            set { mstrValue1 = value; }
        }

        public string string2
        {
            get { return mstrValue2; }
            set { mstrValue2 = value; }
        }

        public string string3
        {
            get { return mstrValue3; }
            set { mstrValue3 = value; }
        }

        public double Number1
        {
            get { return mdblNumber1; }
            set { mdblNumber1 = value; }
        }

        public double Number2
        {
            get { return mdblNumber2; }
            set { mdblNumber2 = value; }
        }

        public string EncryptionKey
        {
            get { return mstrEncryptionKey; }
            set { mstrEncryptionKey = value; }
        }

        public long ErrCode
        {
            get { return mlngErrCode; }
        }

        public string ErrDescription
        {
            get { return mstrErrDescription; }
        }

        /// <summary>
        /// The plaintext is a four-digit year, a three-digit day of year, HHmm in 24-hour local
        /// time, then the numeric value. Example: string1 "AB" (65+66=131), other strings empty,
        /// all factors 1, Number1 1, Number2 1: 131 + 1 + (1+52) = 185, so day 5 at 09:07 gives
        /// year + "0050907185".
        /// </summary>
        public string GenerateCode()
        {
            DateTime dtNow = DateTime.Now;
            int curYear;
            int curDay;
            string curTime;
            double sumStrValues;
            double doubleCode;
            long longCode;

            curYear = dtNow.Year;
            curDay = dtNow.DayOfYear;
            curTime = AppendZero(dtNow.Hour) + AppendZero(dtNow.Minute);
            sumStrValues = (SumAscString(mstrValue1) * mdblFactor1) +
                            (SumAscString(mstrValue2) * mdblFactor2) +
                            (SumAscString(mstrValue3) * mdblFactor3);
            doubleCode = sumStrValues + ((mdblNumber1 * mdblFactor4) + ((mdblNumber2 + 52) * mdblFactor5));
            // BRIDATORMath.Round rounds halves away from zero, unlike Convert.ToInt64, which
            // rounds halves to even.
            longCode = Convert.ToInt64(BRIDATORMath.Round(doubleCode));

            if (mblnCheckOldCode)
            {
                // The two roundings differ only at exact halves, e.g. 184.5 gives 185 here but 184
                // from Convert.ToInt64.
                mblnPossibleOldCode = (longCode != Convert.ToInt64(doubleCode));
            }

            // Output goes through XOR with mstrEncryptionKey, then ALP; ValidateCode undoes these
            // in the reverse order.
            return EncryptionHelper.EncryptWithALP(EncryptionHelper.XOREncrypt(curYear.ToString() +
                Append2Zero(curDay) + curTime + longCode, mstrEncryptionKey));
        }

        /// <summary>
        /// Same derivation, but it rounds with Convert.ToInt64 (half to even). It is used only as
        /// the fallback comparison inside ValidateCode.
        /// </summary>
        string GenerateOldCode()
        {
            DateTime dtNow = DateTime.Now;
            int curYear;
            int curDay;
            string curTime;
            double sumStrValues;
            double doubleCode;
            long longCode;

            curYear = dtNow.Year;
            curDay = dtNow.DayOfYear;
            curTime = AppendZero(dtNow.Hour) + AppendZero(dtNow.Minute);
            sumStrValues = (SumAscString(mstrValue1) * mdblFactor1) +
                            (SumAscString(mstrValue2) * mdblFactor2) +
                            (SumAscString(mstrValue3) * mdblFactor3);
            doubleCode = sumStrValues + ((mdblNumber1 * mdblFactor4) + ((mdblNumber2 + 52) * mdblFactor5));
            longCode = Convert.ToInt64(doubleCode);

            return EncryptionHelper.EncryptWithALP(EncryptionHelper.XOREncrypt(curYear.ToString() +
                Append2Zero(curDay) + curTime + longCode, mstrEncryptionKey));
        }

        /// <summary>
        /// Rebuilds the code for the current moment from this instance's inputs. It passes when the
        /// numeric parts match and the two embedded timestamps lie within minutes of each other in
        /// either direction. Every exit sets ErrCode and ErrDescription.
        /// </summary>
        public bool ValidateCode(string code, double minutes)
        {
            if (code == null || code.Length == 0)
            {
                mlngErrCode = 2;
                mstrErrDescription = "Security code is invalid.";
                return false;
            }

            // Enabled only around this GenerateCode call and cleared right after, so direct
            // GenerateCode calls never touch mblnPossibleOldCode.
            mblnCheckOldCode = true;
            mblnPossibleOldCode = false;
            string givenCodeDecrypted = EncryptionHelper.DecryptWithALP(code);
            string validationCodeDecrypted = EncryptionHelper.DecryptWithALP(GenerateCode());
            mblnCheckOldCode = false;

            if (givenCodeDecrypted.Length > 0 && validationCodeDecrypted.Length > 0)
            {
                // XOREncrypt is applied again with the same key to recover the plaintext layout
                // used in GenerateCode.
                givenCodeDecrypted = EncryptionHelper.XOREncrypt(givenCodeDecrypted, mstrEncryptionKey);
                validationCodeDecrypted = EncryptionHelper.XOREncrypt(validationCodeDecrypted, mstrEncryptionKey);
            }
            else
            {
                mlngErrCode = 2;
                mstrErrDescription = "Security code is invalid.";
                return false;
            }

            string giveCode = string.Empty;
            string validationCode = string.Empty;

            // The first 11 characters are the timestamp (4 year, 3 day, 2 hour, 2 minute); only
            // the remainder is compared. Shorter strings leave the part empty.
            if (givenCodeDecrypted.Length > 11) giveCode = givenCodeDecrypted.Substring(11);
            if (validationCodeDecrypted.Length > 11) validationCode = validationCodeDecrypted.Substring(11);

            bool validationPassed = (giveCode == validationCode);

            // if validation failed, validate against the old way of generation
            if (!validationPassed && mblnPossibleOldCode)
            {
                // The retry happens only when this instance's current value fell exactly on a
                // half, the one case where the two methods produce different numbers.
                validationCodeDecrypted = EncryptionHelper.DecryptWithALP(GenerateOldCode());

                if (validationCodeDecrypted.Length > 0)
                {
                    validationCodeDecrypted = EncryptionHelper.XOREncrypt(validationCodeDecrypted, mstrEncryptionKey);
                }

                if (validationCodeDecrypted.Length > 11) validationCode = validationCodeDecrypted.Substring(11);
                validationPassed = (giveCode == validationCode);
            }

            if (validationPassed)
            {
                bool givenCodeIsValid, validationCodeIsValid;
                // Both strings are parsed; the validation one may now come from GenerateOldCode,
                // which carries the same current timestamp.
                DateTime givenDateTime = ParseDateTime(givenCodeDecrypted, out givenCodeIsValid);
                DateTime ValidationDateTime = ParseDateTime(validationCodeDecrypted, out validationCodeIsValid);

                if (givenCodeIsValid && validationCodeIsValid)
                {
                    // The tolerance is inclusive: a code stamped 10:05 checked at 10:20 with
                    // minutes 15 differs by exactly 15 and passes. The full year and day are
                    // rebuilt, so a window spanning a year boundary still compares correctly.
                    if (Math.Abs((givenDateTime - ValidationDateTime).TotalMinutes) <= minutes)
                    {
                        mlngErrCode = 0;
                        mstrErrDescription = string.Empty;
                        return true;
                    }
                    else
                    {
                        mlngErrCode = 1;
                        mstrErrDescription = "Security code time has expired.";
                        return false;
                    }
                }
                
                // Reached when a timestamp could not be parsed even though the numeric parts
                // matched.
                mlngErrCode = 2;
                mstrErrDescription = "Security code is invalid.";
                return false;
            }

            mlngErrCode = 2;
            mstrErrDescription = "Security code is invalid.";
            return false;
        }

        /// <summary>
        /// An empty key is replaced by the derived directory key. Text and result both pass through
        /// code page 1252, one byte per character, around Cryptor.Decrypt.
        /// </summary>
        public string DirectoryDecrypt(string text, string key)
        {
            if (key.Length == 0)
            {
                string primaryKey = this.PrimaryKey();
                key = this.DirectoryKey(primaryKey);
            }

            Encoding encoding = Encoding.GetEncoding(1252);
            Cryptor crypt = new Cryptor();
            string providerName = "Microsoft Base Cryptographic Provider v1.0";
            byte[] bytesText = encoding.GetBytes(text);

            return encoding.GetString(crypt.Decrypt(bytesText, providerName, key));
        }

        /// <summary>
        /// Counterpart of DirectoryDecrypt, using the same key derivation and code page 1252 byte
        /// mapping around Cryptor.Encrypt.
        /// </summary>
        public string DirectoryEncrypt(string text, string key)
        {
            if (key.Length == 0)
            {
                string primaryKey = this.PrimaryKey();
                key = this.DirectoryKey(primaryKey);
            }

            Encoding encoding = Encoding.GetEncoding(1252);
            Cryptor crypt = new Cryptor();
            string providerName = "Microsoft Base Cryptographic Provider v1.0";
            byte[] bytesText = encoding.GetBytes(text);

            return encoding.GetString(crypt.Encrypt(bytesText, providerName, key));
        }

        /// <summary>
        /// Pads to two digits for hours and minutes, e.g. 7 gives "07".
        /// </summary>
        private string AppendZero(int num)
        {
            if (num < 10)
                return "0" + num.ToString();
            else
                return num.ToString();
        }

        /// <summary>
        /// Pads to three digits so the day of year always fills positions 4 to 6, e.g. 5 gives
        /// "005" and 45 gives "045".
        /// </summary>
        private string Append2Zero(int num)
        {
            if (num < 10)
                return "00" + num.ToString();
            else if (num >= 10 && num <= 99)
                return "0" + num.ToString();
            else
                return num.ToString();
        }

        /// <summary>
        /// Reads the fixed layout written by GenerateCode, starts from the first day of the parsed
        /// year at the parsed hour and minute, then adds day-1 days, e.g. day 032 adds 31 days. A
        /// short string or non-digits throw inside the try, set blnValid to false and return
        /// DateTime.Now, which ValidateCode then ignores.
        /// </summary>
        private DateTime ParseDateTime(string input, out bool blnValid)
        {
            int curYear;
            int curDay;
            int curHour;
            int curMinute;

            try
            {
                blnValid = true;
                curYear = Convert.ToInt32(input.Substring(0, 4));
                curDay = Convert.ToInt32(input.Substring(4, 3));
                curHour = Convert.ToInt32(input.Substring(7, 2));
                curMinute = Convert.ToInt32(input.Substring(9, 2));

                // Fixes the Gregorian calendar so parsing does not depend on the current thread's
                // culture.
                Calendar cal = new CultureInfo("en-US", false).Calendar;
                DateTime dtParsed = new DateTime(curYear, 1, 1, curHour, curMinute, 0, 0, cal);

                return dtParsed.AddDays(curDay - 1);
            }
            catch
            {
                blnValid = false;
                return DateTime.Now;
            }
        }

        /// <summary>
        /// Adds the UTF-16 code of every character, e.g. "AB" gives 65 + 66 = 131; an empty string
        /// gives 0.
        /// </summary>
        private double SumAscString(string input)
        {
            double result = 0;
            for (Int32 i = 0; i < input.Length; i++)
            {
                result += input[i];
            }
            return result;
        }

        /// <summary>
        /// Builds the directory key by passing the given key between two fixed strings to
        /// EncryptionHelper.GetMultiPartEncryptionKey. The strings pass through code page 1252 on
        /// the way in.
        /// </summary>
        private string DirectoryKey(string key)
        {
            Encoding encoding = Encoding.GetEncoding(1252);

            byte[] byte1 = encoding.GetBytes("DIRECTORY_KEY_PART1_PLACEHOLDER");
            byte[] byte2 = encoding.GetBytes("DIRECTORY_KEY_PART2_PLACEHOLDER");

            string s1 = encoding.GetString(byte1);
            string s2 = encoding.GetString(byte2);

            return EncryptionHelper.GetMultiPartEncryptionKey(s1, key, s2);
        }

        /// <summary>
        /// Returns a fixed string after a code page 1252 round trip; DirectoryEncrypt and
        /// DirectoryDecrypt use it as the input to DirectoryKey.
        /// </summary>
        private string PrimaryKey()
        {
            Encoding encoding = Encoding.GetEncoding(1252);

            byte[] byte1 = encoding.GetBytes("PRIMARY_KEY_PLACEHOLDER");

            return encoding.GetString(byte1);
        }
    }
}
