/*
 * Holds one file name as a row object for the refresh checklist.
 */
namespace BRIDATOR.Sbrowser.IO
{
    public class Files
    {
        /// <summary>
        /// The list column binds to this property by its name, so renaming it empties that column.
        /// </summary>
        public string FileNames { get; set; }
    }
}
