/*
 * Static helpers for a web application: they read connection strings and root folders from
 * appSettings, decode hex-encoded text whose key travels inside the string, open files, reach the
 * request cache and compress responses. The two root folders are read once and then kept in static
 * fields, with both first loads guarded by one shared lock. The compression helpers are meant to
 * run in order: IsGZipSupported checks the request, GZipEncodePage installs a compressing filter
 * and sets Content-Encoding, and GetGZipCacheKey later reads that header back to pick a key
 * suffix.
 */
using System;
using System.Configuration;
using System.IO;
using System.Security;
using System.Text;
using System.Web;
using System.Web.Caching;
using System.Web.UI;

namespace BRIDATOR.Configuration
{
	public class Utilities
	{
        /// <summary>
        /// 7,200,000 ms is two hours.
        /// </summary>
        private const double slidingExpirationMilliseconds = 7200000D;
		private static string bridatorRootPath = null;
        private static string siteRootPath = null;
        /// <summary>
        /// Shared by both root-path getters, so a first load of one briefly blocks a first load of
        /// the other.
        /// </summary>
        private static object lockObject = new object();
        /// <summary>
        /// Repeated multiplication with no overflow check; for example, raise(2, 3) multiplies 1 by
        /// 2 three times to give 8, and an exponent of 0 or less gives 1.
        /// </summary>
        private static long raise(long value, long exponent) {
            long accum = 1;
            for (long i = 0; i < exponent; i++) {
                accum = accum * value;
            }
            return accum;
        }
        /// <summary>
        /// Builds the base-2 digits by testing each power of two up to the value and prepending a
        /// digit for each, so the most significant bit ends up first. For example, 5 tests 1, 2 and
        /// 4 to give "101". Zero or a negative value gives an empty string.
        /// </summary>
        private static string LongToBinary(long lngData) {
            StringBuilder binStr = new StringBuilder();
            for (long iCnt = 0; raise(2, iCnt) <= lngData; iCnt++) {
                if ((raise(2, iCnt) & lngData) > 0) {
                    binStr.Insert(0, "1");
                }
                else {
                    binStr.Insert(0, "0");
                }
            }
            return binStr.ToString();
        }
        internal static double SlidingExpirationMilliseconds
        {
            get { return slidingExpirationMilliseconds; }
        }
        /// <summary>
        /// Expected input is an optional leading "I" (any case), two hex digits forming an 8-bit
        /// mask, eight key characters spread over both ends, then hex pairs. The remaining text
        /// must hold at least 2 + 8 characters and an even number of hex digits after that, or
        /// Substring or Convert throws. Empty input returns an empty string.
        /// </summary>
        internal static string DecryptWithALP(string strData) {
            StringBuilder magic = new StringBuilder();
            StringBuilder decoded = new StringBuilder();
            bool xor = false;
            int magicIndex = 0;
            int strDataIndex = 0;
            int i32Val = 0;
            int i32Key = 0;
            int i32Range = 255;
            string binStr = null;

            i32Key = 8;

            if (strData.Length > 0) {
                if (string.Compare(strData.Substring(0, 1), "I",
                    System.StringComparison.OrdinalIgnoreCase) == 0) {
                    // With the prefix, out-of-range values wrap modulo 256 instead of 255.
                    i32Range = 256;
                    strData = strData.Substring(1);
                }
                //first get the group string
                binStr = LongToBinary(
                    Convert.ToInt64(strData.Substring(0, 2), 16)).PadLeft(i32Key, '0');
                strData = strData.Substring(2);
                //reorder the string based on the group string
                for (magicIndex = (i32Key -1); magicIndex >= 0; magicIndex--) {
                    // Walks the mask from bit 7 down and inserts at the front, so magic[k] always
                    // comes from the end chosen by binStr[k]: the front of the data for '1', the
                    // back for '0'. For example, mask "A5" is 165, which gives "10100101".
                    if (binStr[magicIndex] == '1') {
                        magic.Insert(0, strData[0]);
                        strData = strData.Substring(1);
                    }
                    else {
                        magic.Insert(0, strData[strData.Length - 1]);
                        strData = strData.Substring(0, strData.Length - 1);
                    }
                }
                //decode the string
                magicIndex = 0;
                // Alternate pairs subtract and then add the code of the current key character,
                // cycling through all eight key characters.
                for (strDataIndex = 0; strDataIndex < strData.Length; strDataIndex = strDataIndex + 2) {
                    xor = !xor;
                    if (xor) {
                        i32Val = Convert.ToInt32(strData.Substring(strDataIndex, 2), 16) -
                            Convert.ToInt32(magic[magicIndex]);
                    }
                    else {
                        i32Val = Convert.ToInt32(strData.Substring(strDataIndex, 2), 16) +
                            Convert.ToInt32(magic[magicIndex]);
                    }
                    // Example: pair "41" is 65, and the key 'B' is 66; subtracting gives -1, which
                    // wraps to 254, or to 255 with the "I" prefix.
                    if (i32Val > 255) {
                        i32Val -= i32Range;
                    }
                    else if (i32Val < 0) {
                        i32Val += i32Range;
                    }
                    decoded.Append(Convert.ToChar(i32Val));
                    magicIndex = ((magicIndex + 1) % i32Key);
                }
                return decoded.ToString();
            }
            return string.Empty;
        }
        public static string BRIDATORWebsiteRootPhysicalPath {
            get { return Utilities.BRIDATOR_ROOT_DIR; }
        }

        public static string GetMainConnectionString() {
            return ConfigurationManager.AppSettings["CONNECTION_STRING"];
        }
        public static string GetLogsConnectionString() {
            return ConfigurationManager.AppSettings["LOGS_CONNECTION"];
        }
        public static string GetDeploymentsConnectionString() {
            return ConfigurationManager.AppSettings["DEPLOYMENTS_CONNECTION"];
        }
        /// <summary>
        /// Returns an empty string when the setting is missing or empty. Otherwise it parses the
        /// stored string and replaces its user ID and password with the given ones.
        /// </summary>
        public static string GetDeploymentsConnectionString(string username, string password) {
            string strConnectionString =
                ConfigurationManager.AppSettings["DEPLOYMENTS_CONNECTION"];
            string globalConnectionString = string.Empty;

                if (!string.IsNullOrEmpty(strConnectionString)) {
                    globalConnectionString = (new System.Data.SqlClient.SqlConnectionStringBuilder(strConnectionString) {
                        UserID = username, Password = password
                    }).ToString();
                }

            return globalConnectionString;
        }
        #region Paths
        /// <summary>
        /// Double-checked locking: the value is read once per process, so later changes to the
        /// setting are not seen. A missing or empty setting falls back to a fixed default folder.
        /// </summary>
        internal static string BRIDATOR_ROOT_DIR {
            get {
                if (Utilities.bridatorRootPath == null) {
                    lock (Utilities.lockObject) {
                        if (Utilities.bridatorRootPath == null) {
                            string strRootDir = ConfigurationManager.AppSettings["BRIDATOR Websites"];
                            if (strRootDir == null || strRootDir.Length == 0) {
                                strRootDir = "C:\\Web Sites";
                            }
                            Utilities.bridatorRootPath = strRootDir;
                        }
                    }
                }
                return Utilities.bridatorRootPath;
            }
        }
		internal static string SITE_ROOT_DIR {
			get {
				if (Utilities.siteRootPath == null) {
					// This shares the same lock as BRIDATOR_ROOT_DIR. The lock only guards the
					// first load.
					lock (Utilities.lockObject) {
						if (Utilities.siteRootPath == null) {
                            string strRootDir = ConfigurationManager.AppSettings["SITE_ROOT_PATH"];
                            if (strRootDir == null || strRootDir.Length == 0) {
                                strRootDir = "C:\\Web Sites";
                            }
                            Utilities.siteRootPath = strRootDir;
						}
					}
				}
				return Utilities.siteRootPath;
			}
		}
		#endregion // Paths
        #region Cache Support
        /// <summary>
        /// Returns null outside an HTTP request, such as on a background thread, so callers must
        /// check the result.
        /// </summary>
        internal static Cache GetCache() {
            HttpContext currentHttp = HttpContext.Current;
            if (currentHttp != null) {
                return HttpContext.Current.Cache;
            }
            return null;
        }
        #endregion Cache Support

        #region File utilities
        /// <summary>
        /// A relative name resolves against the process's current directory. The method returns the
        /// absolute path, or an empty string if no file exists there.
        /// </summary>
        internal static string FindFilePath(string strFileName) {
			FileInfo fileInformation = new FileInfo(strFileName);
			if (fileInformation.Exists) {
				return fileInformation.FullName;
			}
			return string.Empty;
		}
		internal static string LoadFile(string strFileName) {
			// Create a file stream and put it in the reader
			FileStream fileStream = new FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
			// Encoding.Default is the system code page, so a file saved in another encoding may
			// read incorrectly. FileShare.Read lets other readers open the file at the same time.
			StreamReader reader = new StreamReader(fileStream, System.Text.Encoding.Default);

			string strReturnValue = reader.ReadToEnd();
			
			// Close the streams
			reader.Close();
			fileStream.Close();

			return strReturnValue;
		}
		#endregion // File utilities
        #region GZip
        /// <summary>
        /// Any exception, such as touching the request where none is available, is swallowed and
        /// yields false.
        /// </summary>
        public static bool IsGZipSupported() {
            // returns true if the client browser supports GZip, else false.
            try {
                if (HttpContext.Current != null) {
                    string acceptEncoding =
                        HttpContext.Current.Request.Headers["Accept-Encoding"];
                    if (!string.IsNullOrEmpty(acceptEncoding)) {
                        // This is a case-sensitive substring match, so "x-gzip" also counts and
                        // "GZIP" does not.
                        if (acceptEncoding.Contains("gzip") ||
                            acceptEncoding.Contains("deflate")) {
                            return true;
                        }
                    }
                }
            }
            catch {
            }
            return false;
        }
        /// <summary>
        /// Reads the response header that GZipEncodePage set, giving a suffix that differs for each
        /// encoding. An uncompressed response gets an empty string. It needs HttpContext.Current to
        /// be present.
        /// </summary>
        public static string GetGZipCacheKey() {
            string strReturnValue =
                HttpContext.Current.Response.Headers["Content-Encoding"];
            if (string.IsNullOrEmpty(strReturnValue)) {
                return string.Empty;
            }
            if (strReturnValue.Contains("gzip")) {
                return "_GZIP";
            }
            if (strReturnValue.Contains("deflate")) {
                return "_DEFLATE";
            }
            return string.Empty;
        }
        /// <summary>
        /// Should run before any output is flushed, since the filter only wraps bytes written after
        /// it is installed.
        /// </summary>
        public static void GZipEncodePage() {
            if (Utilities.IsGZipSupported()) {
                HttpResponse response = HttpContext.Current.Response;
                // gzip wins when both encodings are offered. The else branch serves clients that
                // sent only "deflate", because IsGZipSupported already required one of the two.
                if (HttpContext.Current.Request.Headers["Accept-Encoding"].Contains("gzip")) {
                    response.Filter = new System.IO.Compression.GZipStream(
                        response.Filter, System.IO.Compression.CompressionMode.Compress);
                    // Removing the header before appending it leaves exactly one Content-Encoding
                    // value, even if this method runs twice.
                    response.Headers.Remove("Content-Encoding");
                    response.AppendHeader("Content-Encoding", "gzip");
                }
                else {
                    response.Filter = new System.IO.Compression.DeflateStream(
                        response.Filter, System.IO.Compression.CompressionMode.Compress);
                    response.Headers.Remove("Content-Encoding");
                    response.AppendHeader("Content-Encoding", "deflate");
                }
            }
        }
        #endregion GZip

    }
}
