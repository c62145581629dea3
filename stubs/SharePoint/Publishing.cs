// Stand-in for SharePoint's asset picker (Microsoft.SharePoint.Publishing.WebControls): a button that asks
// the person for a URL and writes it into the element that AssetUrlClientID names.
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.Utilities;

namespace Microsoft.SharePoint.Publishing.WebControls
{
    public class AssetUrlSelector : WebControl
    {
        /// <summary>The picker's own URL box; this stand-in renders none.</summary>
        public bool AssetUrlTextBoxVisible { get; set; }

        public string AssetUrlClientID { get; set; }

        public string PickerButtonText { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            string box = "document.getElementById('" + SPHttpUtility.EcmaScriptStringLiteralEncode(AssetUrlClientID) + "')";
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "button");
            writer.AddAttribute(HtmlTextWriterAttribute.Value, PickerButtonText);
            writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "var u = prompt('URL of the asset', " + box + ".value); if (u != null) " + box + ".value = u;");
            AddAttributesToRender(writer);
            writer.RenderBeginTag(HtmlTextWriterTag.Input);
            writer.RenderEndTag();
        }
    }
}
