/*
 * Lists the outcomes a browser support check can report, stored as short values.
 */
namespace BRIDATOR.BrowserInformation
{
    public enum SupportedBrowserResult : short
    {
        OK = 1,
        OutOfDate = 2,
        Unknown = 3,
        Error = 4
    }
}
