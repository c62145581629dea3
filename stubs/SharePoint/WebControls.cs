// Stand-in for SharePoint's Microsoft.SharePoint.WebControls: the controls and helpers that the web parts
// and their tool parts call, built on ordinary WebForms controls.
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Microsoft.SharePoint.WebControls
{
    public static class SPControl
    {
        /// <summary>The site collection of the current request.</summary>
        public static SPSite GetContextSite(HttpContext context)
        {
            return new SPSite(context.Request.Url.AbsoluteUri);
        }
    }

    public class InputFormTextBox : TextBox
    {
    }

    public class ListSelector : Control
    {
        public string SelectedWebId { get; set; }

        public string SelectedListId { get; set; }
    }

    public class WebAttributeDropdown : DropDownList
    {
        public new string[] Items
        {
            set
            {
                base.Items.Clear();
                foreach (string item in value)
                {
                    base.Items.Add(item);
                }
            }
        }

        public string CssClassDropdown
        {
            get { return CssClass; }
            set { CssClass = value; }
        }
    }

    public static class ScriptLink
    {
        /// <summary>Writes the script tag of a file in /_layouts/ on the page.</summary>
        public static void Register(Page page, string name, bool localizable)
        {
            page.ClientScript.RegisterClientScriptInclude(typeof(ScriptLink), name, "/_layouts/" + name);
        }
    }
}
