// Stand-in for SharePoint's Microsoft.SharePoint.WebPartPages: web parts, tool parts and the tool pane,
// built on ordinary WebForms controls (Mono has no System.Web.UI.WebControls.WebParts at run time).
using System;
using System.Web;
using System.Web.UI;

namespace Microsoft.SharePoint.WebPartPages
{
    public class WebPart : Control, INamingContainer
    {
        /// <summary>The tool parts that the tool pane shows for this web part; an empty slot is skipped.</summary>
        public virtual ToolPart[] GetToolParts()
        {
            return new ToolPart[0];
        }
    }

    public class ToolPart : Control, INamingContainer
    {
        public string Title { get; set; }

        /// <summary>The tool pane that holds this tool part.</summary>
        public ToolPane ParentToolPane
        {
            get
            {
                Control c = Parent;
                while (c != null && !(c is ToolPane))
                {
                    c = c.Parent;
                }
                return (ToolPane)c;
            }
        }

        public virtual void ApplyChanges()
        {
        }

        public virtual void SyncChanges()
        {
        }

        public virtual void CancelChanges()
        {
        }

        protected override void Render(HtmlTextWriter writer)
        {
            RenderToolPart(writer);
        }

        protected virtual void RenderToolPart(HtmlTextWriter output)
        {
            RenderChildren(output);
        }
    }

    /// <summary>The editor beside a web part: each tool part under its title.</summary>
    public class ToolPane : Control, INamingContainer
    {
        public WebPart SelectedWebPart { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<div class=\"ms-ToolPane\">");
            foreach (Control c in Controls)
            {
                ToolPart part = c as ToolPart;
                if (part != null)
                {
                    writer.Write("<h3 class=\"ms-TPHeader\">" + HttpUtility.HtmlEncode(part.Title) + "</h3>");
                }
                c.RenderControl(writer);
            }
            writer.Write("</div>");
        }
    }

    public class WebPartToolPart : ToolPart
    {
    }

    public class CustomPropertyToolPart : ToolPart
    {
    }

    public enum Storage
    {
        Shared
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class WebPartStorageAttribute : Attribute
    {
        public WebPartStorageAttribute(Storage storage)
        {
        }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public sealed class FriendlyNameAttribute : Attribute
    {
        public FriendlyNameAttribute(string name)
        {
        }
    }
}
