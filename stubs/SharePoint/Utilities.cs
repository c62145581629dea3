// Stand-in for SharePoint's Microsoft.SharePoint.Utilities: the encoders that the web parts call.
using System.Text;
using System.Web;

namespace Microsoft.SharePoint.Utilities
{
    public static class SPHttpUtility
    {
        public static string HtmlEncode(string value)
        {
            return HttpUtility.HtmlEncode(value ?? "").Replace("'", "&#39;");
        }

        /// <summary>Escapes a value for a JavaScript string literal in either quote, inside a script block.</summary>
        public static string EcmaScriptStringLiteralEncode(string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in value ?? "")
            {
                if (c == '\\' || c == '"' || c == '\'')
                {
                    sb.Append('\\').Append(c);
                }
                else if (c < ' ' || c == '<' || c == '>' || c == '&' || c == '\u2028' || c == '\u2029')
                {
                    sb.AppendFormat("\\u{0:x4}", (int)c);
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }
    }
}
