/*
 * Provides the editing panel for the map web part. It reads the web part's saved settings into
 * text boxes and dropdowns, draws them in a fixed sectioned layout, and writes the edited values
 * back. CreateChildControls fills every control from the selected WSSMapsWebPart and restores
 * saved choices, RenderToolPart draws the controls in its own order, and ApplyChanges copies each
 * control's value into a matching web part property. fieldList and valueList load the field and
 * item dropdowns from the list named by the site path and list name boxes, so those two boxes must
 * hold their values before either is called. Editing the list name posts back and reloads those
 * dropdowns through txtList_Changed.
 */
using VSeWSS.LANLETOR.WSS.GoogleMaps;
using System;
using System.Runtime.CompilerServices;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.WebPartPages;
namespace VSeWSS
{
    /// <summary>
    /// Every control field goes through three steps: it is created in the constructor, configured
    /// and added to Controls in CreateChildControls, and rendered explicitly in RenderToolPart. A
    /// new setting needs all three steps plus a line in ApplyChanges to reach the web part.
    /// </summary>
    public class WSSMapsToolPart : ToolPart
    {
        /// <summary>
        /// Backing store for the site path box, reached only through the txtListLocation property.
        /// </summary>
        private TextBox _txtListLocation;

        /// <summary>
        /// Relative path of the site that fieldList and valueList open below the current context
        /// site. Unlike txtList, its setter attaches no change handler.
        /// </summary>
        private TextBox txtListLocation
        {
            get
            {
                return this._txtListLocation;
            }
            // Synchronized makes the setter hold a lock on this instance while it stores the box.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                this._txtListLocation = value;
            }
        }
        private TextBox _txtList;

        /// <summary>
        /// List title that fieldList and valueList use to index the site's lists.
        /// </summary>
        private TextBox txtList
        {
            get
            {
                return this._txtList;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The TextChanged handler moves with the box. It is detached from the old box
                // before the new one is stored, so a replaced box no longer refreshes the
                // dropdowns. It is attached to the new box, so each box raises the handler at most
                // once per change. Only the list name box is wired this way.
                EventHandler eventHandler = new EventHandler(this.txtList_Changed);
                // Removing a freshly built delegate works because delegate equality compares
                // target and method, so it matches the one added for the old box.
                if (this._txtList != null)
                {
                    this._txtList.TextChanged -= eventHandler;
                }
                this._txtList = value;
                if (this._txtList != null)
                {
                    this._txtList.TextChanged += eventHandler;
                }
            }
        }
        /// <summary>
        /// The text boxes and dropdowns below map one to one onto web part properties in
        /// ApplyChanges; for example, ddlZoom feeds Zoom and txtLat feeds singleLat.
        /// </summary>
        private TextBox txtImage;
        private TextBox txtKey;
        private Button btnBrowse;
        /// <summary>
        /// Field pickers, holding the field titles of the chosen list as loaded by fieldList.
        /// </summary>
        private DropDownList ddlTitle;
        private DropDownList ddlLong;
        private DropDownList ddlLat;
        private DropDownList ddlPicture;
        private DropDownList ddlDescription;
        /// <summary>
        /// Holds list item IDs as values, filled by valueList, and feeds MapCentre.
        /// </summary>
        private DropDownList ddlValues;
        /// <summary>
        /// Fixed options built in CreateChildControls rather than loaded from the list.
        /// </summary>
        private DropDownList ddlZoom;
        private DropDownList ddlMapType;
        /// <summary>
        /// Link written inside the API key section header.
        /// </summary>
        private HyperLink l;
        /// <summary>
        /// The four boxes from here hold the single-point settings, which do not depend on the list
        /// settings.
        /// </summary>
        private TextBox txtTitle;
        private TextBox txtLong;
        private TextBox txtLat;
        private TextBox txtSingleImage;
        /// <summary>
        /// Creates every control up front, so CreateChildControls and the render code never meet a
        /// null field. Assigning through the txtList property also attaches its change handler.
        /// </summary>
        public WSSMapsToolPart()
        {
            this.txtListLocation = new TextBox();
            this.txtList = new TextBox();
            this.txtImage = new TextBox();
            this.txtKey = new TextBox();
            this.btnBrowse = new Button();
            this.ddlTitle = new DropDownList();
            this.ddlLong = new DropDownList();
            this.ddlLat = new DropDownList();
            this.ddlPicture = new DropDownList();
            this.ddlDescription = new DropDownList();
            this.ddlValues = new DropDownList();
            this.ddlZoom = new DropDownList();
            this.ddlMapType = new DropDownList();
            this.l = new HyperLink();
            this.txtTitle = new TextBox();
            this.txtLong = new TextBox();
            this.txtLat = new TextBox();
            this.txtSingleImage = new TextBox();
            // Heading of this part in the tool pane.
            this.Title = "Map Options";
        }

        public override void ApplyChanges()
        {
            // The cast assumes the tool pane's selected part is a WSSMapsWebPart; any other part
            // type throws InvalidCastException here, before any property is written.
            WSSMapsWebPart selectedWebPart = (WSSMapsWebPart)this.ParentToolPane.SelectedWebPart;
            selectedWebPart.the_site = this.txtListLocation.Text;
            selectedWebPart.the_list = this.txtList.Text;
            // SelectedValue is the empty string when a dropdown has no items, for example after a
            // list name that failed to load. CreateChildControls then skips restoring that choice
            // on the next edit.
            selectedWebPart.fieldTitle = this.ddlTitle.SelectedValue;
            selectedWebPart.fieldLong = this.ddlLong.SelectedValue;
            selectedWebPart.fieldLat = this.ddlLat.SelectedValue;
            // Text boxes are copied as typed, with no trimming or format checks; coordinates stay
            // strings.
            selectedWebPart.defaultImageURL = this.txtImage.Text;
            selectedWebPart.fieldImage = this.ddlPicture.SelectedValue;
            selectedWebPart.fieldDescription = this.ddlDescription.SelectedValue;
            selectedWebPart.singleTitle = this.txtTitle.Text;
            selectedWebPart.singleLong = this.txtLong.Text;
            selectedWebPart.singleLat = this.txtLat.Text;
            selectedWebPart.singleImageURL = this.txtSingleImage.Text;
            selectedWebPart.APIKey = this.txtKey.Text;
            // MapCentre receives the selected item's ID in text form, not its title.
            selectedWebPart.MapCentre = this.ddlValues.SelectedValue;
            selectedWebPart.Zoom = this.ddlZoom.SelectedValue;
            // The selected value string, such as G_HYBRID_MAP, is passed through unchanged.
            selectedWebPart.MapType = this.ddlMapType.SelectedValue;
        }

        /// <summary>
        /// Left empty: the controls are filled from the web part only in CreateChildControls, not
        /// here.
        /// </summary>
        public override void SyncChanges()
        {
        }

        /// <summary>
        /// Left empty, so cancelling writes nothing to the web part; only ApplyChanges writes to
        /// it.
        /// </summary>
        public override void CancelChanges()
        {
        }

        /// <summary>
        /// Adds nothing to the base behaviour.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
        }
        /// <summary>
        /// Controls are written in the order of this method, not the order in which they were added
        /// to Controls, so moving a section on screen means moving its block here.
        /// </summary>
        protected override void RenderToolPart(HtmlTextWriter output)
        {
            // EnsureChildControls runs CreateChildControls first if it has not run yet, so every
            // control is filled before RenderControl is called on it.
            this.EnsureChildControls();
            // Each setting follows one pattern: a head div with its label, a body div with its
            // control, and an empty dotted-line div as a separator. WriteBeginTag leaves the tag
            // open for attributes, and the TagRightChar written after them closes it.
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Google Maps API Key");
            // The break puts the sign-up link on its own line inside the header div.
            output.WriteBreak();
            this.l.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtKey.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Zoom Level");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlZoom.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Map Type");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlMapType.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            // ms-TPTitle opens a group. The list settings group runs from here to the Single Point
            // title further down.
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "ms-TPTitle");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Using a List");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Relative path to Site");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtListLocation.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("List Name");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtList.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            // The field pickers follow; they stay empty until a list name loads.
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionTitle");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Picking fields from the list");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Which field holds the Name of the Building?");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlTitle.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Which field holds the 'Longitude'?");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlLong.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Which field holds the 'Latitude'?");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlLat.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Which field holds the HTML description");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlDescription.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionTitle");
            output.Write(HtmlTextWriter.TagRightChar);
            // The image field picker and the default image box share this section.
            output.Write("Images");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Which field holds the URL of the image?");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlPicture.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Find a default image to be used if there is no image field or it is blank");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtImage.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            // The centre picker offers the list's items, so it is empty when no list has loaded.
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionTitle");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Map Centre");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Pick a value from your list to centre the map on");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.ddlValues.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            // Second group: a single location typed in directly, with no list involved.
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "ms-TPTitle");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Single Point");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Location's 'Longitude'");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtLong.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Location's 'Latitude'");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtLat.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Location's Title");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtTitle.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionHead");
            output.Write(HtmlTextWriter.TagRightChar);
            output.Write("Image URL");
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserSectionBody");
            output.Write(HtmlTextWriter.TagRightChar);
            this.txtSingleImage.RenderControl(output);
            output.WriteEndTag("div");
            output.WriteBeginTag("div");
            output.WriteAttribute("class", "UserDottedLine");
            output.Write(HtmlTextWriter.TagRightChar);
            output.WriteEndTag("div");
        }

        /// <summary>
        /// Reloads the five field pickers and the centre dropdown from the current site path and
        /// list name. Each call clears its dropdown first, so choices made for the previous list
        /// are dropped and the first item of the new list shows until the user picks again.
        /// </summary>
        protected void txtList_Changed(object sender, EventArgs e)
        {
            this.fieldList(this.ddlTitle);
            this.fieldList(this.ddlLong);
            this.fieldList(this.ddlLat);
            this.fieldList(this.ddlPicture);
            this.fieldList(this.ddlDescription);
            // Filled last because it reads list items rather than fields.
            this.valueList(this.ddlValues);
        }

        /// <summary>
        /// Fills the controls from the saved web part settings, restores saved choices and adds
        /// each control to Controls. Each dropdown is loaded before its saved value is looked up,
        /// since FindByValue can only match items that are already present.
        /// </summary>
        protected override void CreateChildControls()
        {
            WSSMapsWebPart selectedWebPart = (WSSMapsWebPart)this.ParentToolPane.SelectedWebPart;
            // The link opens in a separate browser window through its target.
            this.l.Text = "Register for a Google Maps API Key in a New Window";
            this.l.NavigateUrl = "http://code.google.com/apis/maps/signup.html";
            this.l.ToolTip = "Google Maps API Key";
            this.l.Target = "_new";
            this.Controls.Add(this.l);
            // The click calls the client script function LaunchSitePicker; no server handler is
            // attached to the button.
            this.btnBrowse.Attributes.Add("onClick", "LaunchSitePicker()");
            this.btnBrowse.Text = "Browse...";
            this.Controls.Add(this.btnBrowse);
            // AutoPostBack makes a change to the path submit the page at once.
            this.txtListLocation.AutoPostBack = true;
            this.txtListLocation.Text = selectedWebPart.the_site;
            this.Controls.Add(this.txtListLocation);
            // A change here posts back and raises txtList_Changed through the handler
            // attached in the property setter.
            this.txtList.AutoPostBack = true;
            this.txtList.Text = selectedWebPart.the_list;
            this.Controls.Add(this.txtList);
            // Dropdowns are loaded only when a list name was saved; otherwise they stay empty and
            // the restore steps below find nothing. fieldList and valueList read
            // txtListLocation.Text and txtList.Text, which were set from the saved values just
            // above, so those assignments must come first.
            if (!string.IsNullOrEmpty(selectedWebPart.the_list))
            {
                this.fieldList(this.ddlTitle);
                this.fieldList(this.ddlLong);
                this.fieldList(this.ddlLat);
                this.fieldList(this.ddlPicture);
                this.fieldList(this.ddlDescription);
                this.valueList(this.ddlValues);
            }
            // Saved field choices are matched against the field titles loaded by fieldList. An
            // empty saved value, or one that is no longer among them, leaves the first item selected.
            if (!string.IsNullOrEmpty(selectedWebPart.fieldTitle))
            {
                // FindByValue returns the matching item or null, and IndexOf of null gives -1,
                // which clears the selection. For example, with fields loaded as "Title",
                // "Created", "Lat" and a saved fieldTitle "Lat", the index is 2.
                this.ddlTitle.SelectedIndex = this.ddlTitle.Items.IndexOf(this.ddlTitle.Items.FindByValue(selectedWebPart.fieldTitle));
            }
            if (!string.IsNullOrEmpty(selectedWebPart.fieldLat))
            {
                this.ddlLat.SelectedIndex = this.ddlLat.Items.IndexOf(this.ddlLat.Items.FindByValue(selectedWebPart.fieldLat));
            }
            if (!string.IsNullOrEmpty(selectedWebPart.fieldLong))
            {
                this.ddlLong.SelectedIndex = this.ddlLong.Items.IndexOf(this.ddlLong.Items.FindByValue(selectedWebPart.fieldLong));
            }
            if (!string.IsNullOrEmpty(selectedWebPart.fieldImage))
            {
                this.ddlPicture.SelectedIndex = this.ddlPicture.Items.IndexOf(this.ddlPicture.Items.FindByValue(selectedWebPart.fieldImage));
            }
            if (!string.IsNullOrEmpty(selectedWebPart.fieldDescription))
            {
                this.ddlDescription.SelectedIndex = this.ddlDescription.Items.IndexOf(this.ddlDescription.Items.FindByValue(selectedWebPart.fieldDescription));
            }
            // Adding them after their items and selections are set has no effect on where they
            // render; RenderToolPart decides that.
            this.Controls.Add(this.ddlTitle);
            this.Controls.Add(this.ddlLong);
            this.Controls.Add(this.ddlLat);
            this.Controls.Add(this.ddlPicture);
            this.Controls.Add(this.ddlDescription);
            // The two image URL boxes are narrowed to 80 pixels; the other boxes keep their
            // default width.
            this.txtImage.Width = Unit.Pixel(80);
            this.txtImage.Text = selectedWebPart.defaultImageURL;
            this.Controls.Add(this.txtImage);
            // MapCentre holds a list item ID in text form, matching the values built by valueList;
            // an item deleted since leaves the first item selected.
            if (!string.IsNullOrEmpty(selectedWebPart.MapCentre))
            {
                // Same lookup as the field pickers, matched against the item IDs that valueList
                // stored as values.
                this.ddlValues.SelectedIndex = this.ddlValues.Items.IndexOf(this.ddlValues.Items.FindByValue(selectedWebPart.MapCentre));
            }
            this.Controls.Add(this.ddlValues);
            // Restored as plain text with no checks, like the single-point boxes below.
            this.txtKey.Text = selectedWebPart.APIKey;
            this.Controls.Add(this.txtKey);
            this.txtLat.Text = selectedWebPart.singleLat;
            this.Controls.Add(this.txtLat);
            this.txtLong.Text = selectedWebPart.singleLong;
            this.Controls.Add(this.txtLong);
            this.txtTitle.Text = selectedWebPart.singleTitle;
            this.Controls.Add(this.txtTitle);
            this.txtSingleImage.Width = Unit.Pixel(80);
            this.txtSingleImage.Text = selectedWebPart.singleImageURL;
            this.Controls.Add(this.txtSingleImage);

            // Zoom levels from 17 down to 1. Item order is display order, so 17 is selected when
            // no zoom was saved. Text and value differ only for labelled levels; for example, the
            // text "17 - Street Level" has the value "17".
            ListItem dropDownItem = new ListItem();
            dropDownItem.Text = "17 - Street Level";
            dropDownItem.Value = "17";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "16";
            dropDownItem.Value = "16";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "15";
            dropDownItem.Value = "15";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "14 - Town Level";
            dropDownItem.Value = "14";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "13";
            dropDownItem.Value = "13";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "12";
            dropDownItem.Value = "12";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "11 - City Level";
            dropDownItem.Value = "11";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "10";
            dropDownItem.Value = "10";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "9";
            dropDownItem.Value = "9";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "8 - Region Level";
            dropDownItem.Value = "8";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "7";
            dropDownItem.Value = "7";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "6";
            dropDownItem.Value = "6";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "5 - Country Level";
            dropDownItem.Value = "5";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "4";
            dropDownItem.Value = "4";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "3";
            dropDownItem.Value = "3";
            this.ddlZoom.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "2";
            dropDownItem.Value = "2";
            this.ddlZoom.Items.Add(dropDownItem);

            // The lowest level is the one label that does not show its number.
            dropDownItem = new ListItem();
            dropDownItem.Text = "World Level";
            dropDownItem.Value = "1";
            this.ddlZoom.Items.Add(dropDownItem);

            // Normal Map comes first, so it is shown when no map type was saved.
            dropDownItem = new ListItem();
            dropDownItem.Text = "Normal Map";
            dropDownItem.Value = "G_NORMAL_MAP";
            this.ddlMapType.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text = "Hybrid Map";
            dropDownItem.Value = "G_HYBRID_MAP";
            this.ddlMapType.Items.Add(dropDownItem);

            dropDownItem = new ListItem();
            dropDownItem.Text =     "Satellite Map";
            dropDownItem.Value = "G_SATELLITE_MAP";
            this.ddlMapType.Items.Add(dropDownItem);

            // Exactly one item is marked Selected. None was marked while the items were built, and
            // a DropDownList with two selected items throws when it renders.
            if (!string.IsNullOrEmpty(selectedWebPart.MapType))
            {
                this.ddlMapType.Items.FindByValue(selectedWebPart.MapType).Selected = true;
            }
            if (!string.IsNullOrEmpty(selectedWebPart.Zoom))
            {
                this.ddlZoom.Items.FindByValue(selectedWebPart.Zoom).Selected = true;
            }

            // The fixed dropdowns are added last, after their items and saved selections are in
            // place.
            Controls.Add(ddlMapType);
            Controls.Add(ddlZoom);

            // Runs after all the controls are added, so the base step sees the complete Controls
            // collection.
            base.CreateChildControls();
        }

        /// <summary>
        /// Adds one item per field of the named list, using the field's title as both text and
        /// value. The saved choice is therefore a display title, not an internal name. Items of an
        /// earlier list are cleared first, and a site or list that does not exist leaves the dropdown
        /// empty. The same dropdown is returned so calls can be chained.
        /// </summary>
        public DropDownList fieldList(DropDownList outgoingList)
        {
            // The dropdown is cleared before the site is opened, so it is already empty if the
            // lookup below fails.
            outgoingList.Items.Clear();
            try
            {
                // OpenWeb resolves the path against the site of the current request. The using
                // block disposes the opened SPWeb once the fields are read, so the method keeps no
                // SharePoint object after it returns.
                using (Microsoft.SharePoint.SPWeb web = Microsoft.SharePoint.WebControls.SPControl.GetContextSite(this.Context).OpenWeb(this.txtListLocation.Text))
                {
                    // Lists is indexed here by the list's title. An unknown title throws
                    // ArgumentException, which the filter below catches.
                    Microsoft.SharePoint.SPList list = web.Lists[this.txtList.Text];

                    // Two fields with the same title give two items with the same value;
                    // FindByValue in CreateChildControls then restores the first of them.
                    foreach (Microsoft.SharePoint.SPField field in list.Fields)
                    {

                        ListItem siteListItem = new ListItem();
                        siteListItem.Text = field.Title;
                        siteListItem.Value = field.Title;
                        outgoingList.Items.Add(siteListItem);

                    }
                }
            }
            catch (Exception ex) when (ex is ArgumentException || ex is System.IO.FileNotFoundException)
            {
                // The names are mistyped, cleared or no longer exist: the dropdown stays empty.
            }

            // Returns the same instance it was given; the callers in this class ignore it.
            return outgoingList;
        }

        /// <summary>
        /// Adds one item per list item, with the item's title as text and its ID as value. For
        /// example, item 12 titled "Head Office" becomes text "Head Office" with value "12". The ID
        /// is kept as the value, so two items with the same title can still be told apart. Items of
        /// an earlier list are cleared first.
        /// </summary>
        public DropDownList valueList(DropDownList outgoingList)
        {
            outgoingList.Items.Clear();
            try
            {
                // Opens the same site path as fieldList, so both dropdown kinds always describe
                // one list.
                using (Microsoft.SharePoint.SPWeb web = Microsoft.SharePoint.WebControls.SPControl.GetContextSite(this.Context).OpenWeb(this.txtListLocation.Text))
                {
                    Microsoft.SharePoint.SPList list = web.Lists[this.txtList.Text];
                    // Every item of the list adds an entry, so the dropdown grows with the list's
                    // item count.
                    foreach (Microsoft.SharePoint.SPListItem item in list.Items)
                    {

                        ListItem siteListItem = new ListItem();
                        siteListItem.Text = item.Title;
                        // ToString gives the plain decimal ID, the same form that MapCentre stores
                        // and that FindByValue compares against.
                        siteListItem.Value = item.ID.ToString();
                        outgoingList.Items.Add(siteListItem);


                    }
                }
            }
            catch (Exception ex) when (ex is ArgumentException || ex is System.IO.FileNotFoundException)
            {
                // As in fieldList, the dropdown stays empty.
            }

            // Returns the same instance it was given, as fieldList does.
            return outgoingList;
        }
    }
}
