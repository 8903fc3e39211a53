using System.Text;

namespace BRIDATOR.Utilities
{
    /// <summary>
    /// Fills the variables of an e-mail template. A variable stands in the template as its name
    /// between percent signs, as in "Dear %firstname%,".
    /// </summary>
    public static class TemplateHelper
    {
        /// <summary>
        /// Replaces every occurrence of the variable name (given with or without its percent
        /// signs) in the template with value, in place.
        /// </summary>
        public static void ReplaceVariable(StringBuilder template, string name, string value)
        {
            string placeholder = name.StartsWith("%") && name.EndsWith("%") && name.Length > 1 ? name : "%" + name + "%";
            template.Replace(placeholder, value ?? string.Empty);
        }
    }
}
