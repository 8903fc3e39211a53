namespace BRIDATOR.BrowserInformation
{
    using System;

    public static class StringExtensions
    {
        /// <summary>
        /// Tells whether value occurs in source, ignoring case; false when either is null.
        /// </summary>
        public static bool ContainsExt(this string source, string value)
        {
            if (source == null || value == null)
            {
                return false;
            }
            return source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
