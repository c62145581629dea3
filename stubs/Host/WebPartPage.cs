// Stand-in for a SharePoint web part page: a server form holding one web part, and in the edit view
// the tool pane with the web part's tool parts and OK, Apply and Cancel.
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.WebPartPages;

namespace SharePointHost
{
    public class WebPartPage : Page
    {
        private readonly WebPart webPart;
        private readonly bool edit;
        private readonly List<ToolPart> toolParts = new List<ToolPart>();

        public WebPartPage(Type type, Dictionary<string, string> settings, bool edit)
        {
            webPart = (WebPart)Activator.CreateInstance(type);
            foreach (KeyValuePair<string, string> setting in settings)
            {
                // Each setting is set as a string on the property of that name, so an unknown key
                // or a property of another type throws here, whereas SharePoint keeps typed web
                // part properties.
                type.GetProperty(setting.Key).SetValue(webPart, setting.Value, null);
            }
            this.edit = edit;
        }

        /// <summary>The web part's settings as OK or Apply left them; null when neither was pressed.</summary>
        public Dictionary<string, string> Stored { get; private set; }

        protected override void FrameworkInitialize()
        {
            base.FrameworkInitialize();
            Controls.Add(new LiteralControl("<!DOCTYPE html>\n<html><head><title>" + webPart.GetType().Name + "</title></head><body>\n"));
            HtmlForm form = new HtmlForm { ID = "aspnetForm" };
            Controls.Add(form);
            form.Controls.Add(webPart);
            if (edit)
            {
                ToolPane pane = new ToolPane { ID = "ToolPane", SelectedWebPart = webPart };
                form.Controls.Add(pane);
                foreach (ToolPart part in webPart.GetToolParts())
                {
                    if (part != null)
                    {
                        toolParts.Add(part);
                        pane.Controls.Add(part);
                    }
                }
                pane.Controls.Add(Command("OK", Apply));
                pane.Controls.Add(Command("Apply", Apply));
                pane.Controls.Add(Command("Cancel", Cancel));
            }
            else
            {
                form.Controls.Add(new LiteralControl("<p><a href=\"?edit=1\">Edit Web Part</a></p>"));
            }
            Controls.Add(new LiteralControl("\n</body></html>"));
        }

        private static Button Command(string text, EventHandler click)
        {
            Button button = new Button { ID = text, Text = text };
            button.Click += click;
            return button;
        }

        private void Apply(object sender, EventArgs e)
        {
            toolParts.ForEach(p => p.ApplyChanges());
            toolParts.ForEach(p => p.SyncChanges());
            Stored = new Dictionary<string, string>();
            foreach (PropertyInfo property in webPart.GetType().GetProperties())
            {
                if (property.IsDefined(typeof(WebPartStorageAttribute), true))
                {
                    Stored[property.Name] = (string)property.GetValue(webPart, null);
                }
            }
            if (((Control)sender).ID == "OK")
            {
                Response.Redirect(Request.Path, false);
            }
        }

        private void Cancel(object sender, EventArgs e)
        {
            toolParts.ForEach(p => p.CancelChanges());
            Response.Redirect(Request.Path, false);
        }
    }
}
