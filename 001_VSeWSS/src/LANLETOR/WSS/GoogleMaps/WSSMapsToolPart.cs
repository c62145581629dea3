/*
 * Builds the editing pane for the map web part and copies settings between its controls and the
 * WSSMapsWebPart being edited. CreateChildControls creates every control and keeps it in a field,
 * so SyncChanges and ApplyChanges only work after it has run. SyncChanges loads the web part's
 * stored values into the controls, and ApplyChanges writes them back. A checkbox picks the mode.
 * In list mode a site and list are chosen, and the lat, long, title and image boxes hold column
 * names. In single-point mode the same boxes hold the point's own values. makeInvisible shows the
 * div for the current mode, and getSiteName and getListName look up titles in the current site
 * collection.
 */
using System;
using System.Diagnostics;
using System.Security.Permissions;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Security;
using Microsoft.SharePoint.WebControls;
using System.Collections.Generic;
using System.Web.UI.HtmlControls;


namespace VSeWSS.LANLETOR.WSS.GoogleMaps
{
    /// <summary>
    /// Every method that reads or writes settings casts ParentToolPane.SelectedWebPart to
    /// WSSMapsWebPart, so using this tool part with any other web part type makes that cast throw.
    /// </summary>
    public class WSSMapsToolPart : ToolPart
    {

        /// <summary>
        /// CreateChildControls assigns this field twice. Once it finishes, the field holds the
        /// "Choose map layout" label, so that is the label convertLatLong writes its errors into.
        /// </summary>
        private Label _lblText;
        private Microsoft.SharePoint.WebControls.InputFormTextBox _txtFirstName;
        private Microsoft.SharePoint.WebControls.InputFormTextBox _txtLastName;
        /// <summary>
        /// Its SelectedWebId and SelectedListId become the web part's the_site and the_list in list
        /// mode.
        /// </summary>
        private Microsoft.SharePoint.WebControls.ListSelector _ddlAreaList;
        private InputFormTextBox _txtAPIKey;
        private CheckBox _chklist;
        /// <summary>
        /// This div holds the list controls; _divManual holds the single-point controls.
        /// makeInvisible shows one of the two and hides the other.
        /// </summary>
        private HtmlGenericControl _divList;
        private HtmlGenericControl _divManual;
        /// <summary>
        /// In list mode this box holds the ID of the list item to centre the map on, which is saved
        /// to MapCentre.
        /// </summary>
        private InputFormTextBox _txtMapCentre;
        /// <summary>
        /// In single-point mode this "Lat,Long" text is saved to MapCentre instead of
        /// _txtMapCentre.
        /// </summary>
        private InputFormTextBox _txtManualMapCentre;
        /// <summary>
        /// These four boxes do two jobs. In list mode they hold the names of the columns that store
        /// latitude, longitude, title and image. In single-point mode they hold the point's own
        /// values.
        /// </summary>
        private InputFormTextBox _txtlat;
        private InputFormTextBox _txtlong;
        private InputFormTextBox _txttitle;
        private InputFormTextBox _txtimageURL;
        private WebAttributeDropdown _ddlTypeOfView;
        private WebAttributeDropdown _ddlZoom;
        /// <summary>
        /// getSiteName and getListName overwrite these three fields on every call, so they carry no
        /// state between calls.
        /// </summary>
        private Microsoft.SharePoint.Administration.SPWebApplication webapp;
        private Microsoft.SharePoint.SPSite site;
        private Microsoft.SharePoint.Administration.SPWebService service;

        /// <summary>
        /// Splits "lat,long" on commas and puts the first two parts into the Lat and Long boxes.
        /// For example, "35.1,-106.6" gives "35.1" and "-106.6". Input with no comma makes i[1]
        /// throw, and a null string throws on Split. Either way the exception text is shown in
        /// _lblText and both boxes keep what they had.
        /// </summary>
        public void convertLatLong(string newValue)
        {
            try
            {
                System.Collections.Specialized.StringCollection i = new System.Collections.Specialized.StringCollection();
                i.AddRange(newValue.Split(','));
                this._txtlat.Text = i[0];
                this._txtlong.Text = i[1];
            }
            catch (Exception ex)
            {
                this._lblText.Text = "Lat,Long Error<br />" + ex.ToString();
            }

        }

        /// <summary>
        /// Joins the selector's web and list ids with a trailing ",0". For example, web W and list
        /// L give "W,L,0".
        /// </summary>
        public string convertAreaList()
        {
            return this._ddlAreaList.SelectedWebId + "," + this._ddlAreaList.SelectedListId + ",0";

        }

        /// <summary>
        /// Sets CSS display so exactly one div shows. true shows the list div and hides the manual
        /// div; false does the reverse.
        /// </summary>
        public void makeInvisible(bool showlist)
        {
            string display1;
            string display2;
            if (showlist == true)
            {
                display1 = "inline";
                display2 = "none";
            }
            else
            {
                display1 = "none";
                display2 = "inline";
            }
            this._divList.Style.Add("display", display1);
            this._divManual.Style.Add("display", display2);
        }

        /// <summary>
        /// Opens the site collection from the current request URL, then finds the same collection
        /// through its web application. It opens the web named by SiteID inside that collection and
        /// returns the web's Title.
        /// </summary>
        public string getSiteName(string SiteID)
        {
            string returnval;
            string reqURL;
            webapp = new Microsoft.SharePoint.Administration.SPWebApplication();
            reqURL = this.Page.Request.Url.AbsoluteUri;
            site = new Microsoft.SharePoint.SPSite(reqURL);
            service = site.WebApplication.WebService;
            webapp = service.WebApplications[site.WebApplication.Name];
            // The using disposes the SPSite opened from the request URL once its ServerRelativeUrl
            // has been read. site is then replaced by the copy from the web application's Sites
            // collection, which the next using disposes.
            using (SPSite requestSite = site)
            {
                site = webapp.Sites[requestSite.ServerRelativeUrl];
            }
            using (site)
            using (SPWeb web = site.OpenWeb(SiteID))
            {
                returnval = web.Title;
            }

            return returnval;
        }

        /// <summary>
        /// Resolves a list title in the same way getSiteName resolves the site. A bare GUID is
        /// looked up in the root web. A value of the form "web\GUID" opens that web and looks up
        /// the GUID after the backslash.
        /// </summary>
        public string getListName(string ListID)
        {
            string returnval;
            int i;
            // i is -1 when there is no backslash. For "sub\{guid}", Substring(0, i) is "sub" and
            // Substring(i) is "\{guid}", from which Replace removes the backslash before it is
            // parsed as a Guid.
            i = ListID.IndexOf(@"\");
            string reqURL;
            webapp = new Microsoft.SharePoint.Administration.SPWebApplication();
            reqURL = this.Page.Request.Url.AbsoluteUri;
            site = new Microsoft.SharePoint.SPSite(reqURL);
            service = site.WebApplication.WebService;
            webapp = service.WebApplications[site.WebApplication.Name];
            using (SPSite requestSite = site)
            {
                site = webapp.Sites[requestSite.ServerRelativeUrl];
            }

            using (site)
            if (i == -1)
            {
                returnval = site.RootWeb.Lists[new Guid(ListID)].Title;
            }
            else
            {
                using (SPWeb web = site.OpenWeb(ListID.Substring(0, i)))
                {
                    returnval = web.Lists[new Guid(ListID.Substring(i).Replace(@"\", ""))].Title;
                }
            }

            return returnval;
        }
        /// <summary>
        /// Writes the pane's values into the web part. The Lat, Long, Title and Image boxes always
        /// go into the field* properties. The checkbox then decides which mode's properties are
        /// kept and which are cleared.
        /// </summary>
        public override void ApplyChanges()
        {
            WSSMapsWebPart _WebPart = (WSSMapsWebPart)ParentToolPane.SelectedWebPart;
            _WebPart.the_site = this._ddlAreaList.SelectedWebId;
            _WebPart.the_list = this._ddlAreaList.SelectedListId;
            _WebPart.fieldLat = this._txtlat.Text;
            _WebPart.fieldLong = this._txtlong.Text;
            _WebPart.fieldTitle = this._txttitle.Text;
            _WebPart.fieldImage = this._txtimageURL.Text;
            _WebPart.APIKey = this._txtAPIKey.Text;

            // In list mode the single* values are cleared. SyncChanges treats all four being empty
            // as the sign of list mode, and MapCentre takes the item number.
            if (this._chklist.Checked == true)
            {
                _WebPart.singleLat = "";
                _WebPart.singleLong = "";
                _WebPart.singleTitle = "";
                _WebPart.singleImageURL = "";
                _WebPart.MapCentre = this._txtMapCentre.Text;
            }
            else
            {
                _WebPart.singleLat = this._txtlat.Text;
                _WebPart.singleLong = this._txtlong.Text;
                _WebPart.singleTitle = this._txttitle.Text;
                _WebPart.singleImageURL = this._txtimageURL.Text;
                _WebPart.MapCentre = this._txtManualMapCentre.Text;
                // In single-point mode, the_site and the_list are cleared after being set above.
                // isListUsed in the web part then returns false and renders the single point.
                _WebPart.the_list = "";
                _WebPart.the_site = "";
            }

            // The drop-downs only offer the fixed map type and zoom values built in
            // CreateChildControls.
            _WebPart.MapType = this._ddlTypeOfView.SelectedValue;
            _WebPart.Zoom = this._ddlZoom.SelectedValue;

        }

        /// <summary>
        /// Rebuilds the pane from the web part's stored properties. The mode is inferred from the
        /// stored values, not from a saved checkbox state.
        /// </summary>
        public override void SyncChanges()
        {
            WSSMapsWebPart _WebPart = (WSSMapsWebPart)ParentToolPane.SelectedWebPart;
            Debug.WriteLine("Start SyncChanges");
            this._txtlat.Text = _WebPart.fieldLat;
            this._txtlong.Text = _WebPart.fieldLong;
            this._txttitle.Text = _WebPart.fieldTitle;
            this._txtimageURL.Text = _WebPart.fieldImage;
            this._txtAPIKey.Text = _WebPart.APIKey;

            // Uses the non-short-circuit &, so all four checks run. The list branch is taken only
            // when every single* value is null or empty. A newly added web part, whose constructor
            // sets everything to "", also lands here.
            if (string.IsNullOrEmpty(_WebPart.singleLat) & string.IsNullOrEmpty(_WebPart.singleLong) & string.IsNullOrEmpty(_WebPart.singleTitle) & string.IsNullOrEmpty(_WebPart.singleImageURL))
            {
                //_WebPart.singleLat and _WebPart.singleLong and _WebPart.singleTitle and _WebPart.singleImageURL are
                //empty strings, must be not a single point at hand so its list option.;
                this._ddlAreaList.SelectedWebId = _WebPart.the_site;
                this._ddlAreaList.SelectedListId = _WebPart.the_list;
                this._txtlat.Text = _WebPart.fieldLat;
                this._txtlong.Text = _WebPart.fieldLong;
                this._txttitle.Text = _WebPart.fieldTitle;
                this._txtimageURL.Text = _WebPart.fieldImage;
                this._chklist.Checked = true;
                this._ddlAreaList.SelectedWebId = _WebPart.the_site;
                this._ddlAreaList.SelectedListId = _WebPart.the_list;
                this._txtAPIKey.Text = _WebPart.APIKey;
                // With an empty the_list, the manual div is shown even though the checkbox is
                // ticked. This is what a new web part displays.
                this.makeInvisible(_WebPart.the_list != "");
                this._txtMapCentre.Text = _WebPart.MapCentre;
            }
            else
            {
                this._txtlat.Text = _WebPart.singleLat;
                this._txtlong.Text = _WebPart.singleLong;
                this._txttitle.Text = _WebPart.singleTitle;
                this._txtimageURL.Text = _WebPart.singleImageURL;
                this._chklist.Checked = false;
                this._ddlAreaList.SelectedWebId = "";
                this._ddlAreaList.SelectedListId = "";
                this._txtAPIKey.Text = _WebPart.APIKey;
                // The single-point branch always shows the manual div and clears the list
                // selector, so a stale site or list is not shown.
                this.makeInvisible(false);
                this._txtManualMapCentre.Text = _WebPart.MapCentre;
            }


        }

        //All controls within the tool pane are included within the infrastructure
        //as controls within an HTML table
        protected override void CreateChildControls()
        {
            //Clear out any controls inside the template.  If you forget this, you'll
            //get duplicate controls added if CreateChildControls gets called more than
            //once. EnsureChildControls only executes the first time
            Controls.Clear();


            //Create an instance of a table control For Each
            //child control created in subclass"* updates it"s value
            //from the matching property in the WebPart.  Fields are laid
            //out vertically down the control in a 2 columns wide table
            //The label for the control supplies the role of a 
            //descriptive prompt for the enduser
            HtmlTable ctrl = new HtmlTable();

            //Create a row with 2 columns in it
            HtmlTableRow hr;
            HtmlTableCell hc;

            // The rows are laid out in a two-column table. hr and hc are reused for each new row
            // and cell, and this first row spans both columns.
            hr = new HtmlTableRow();
            hr.Style.Add("width", "100%");
            hc = new HtmlTableCell();
            hc.ColSpan = 2;
            _lblText = new Label();
            _lblText.Text = "Choose data and picture";
            hc.Controls.Add(_lblText);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            //Get site/list xml for checkbox
            hr = new HtmlTableRow();

            hc = new HtmlTableCell();
            hc.ColSpan = 2;
            _chklist = new CheckBox();
            _chklist.CssClass = "ms-long ms-input";
            _chklist.ID = "ChkList";
            _chklist.Text = "Use a List? ";
            _chklist.EnableViewState = false;


            // Sets the starting state from the web part before SyncChanges runs. The box is ticked
            // whenever a list is stored.
            this._chklist.Checked = !string.IsNullOrEmpty(((WSSMapsWebPart)this.ParentToolPane.SelectedWebPart).the_list);
            hc.Controls.Add(_chklist);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            //Create div that contains the list drop downs
            _divList = new HtmlGenericControl("div");
            hr = new HtmlTableRow();

            //Create the first cell that contains a label
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Area List: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _ddlAreaList = new Microsoft.SharePoint.WebControls.ListSelector();
            // AutoID lets ASP.NET generate the selector's client id from its place in the control
            // tree.
            _ddlAreaList.ClientIDMode = System.Web.UI.ClientIDMode.AutoID;
            hc.Controls.Add(_ddlAreaList);
            hr.Cells.Add(hc);

            // Add table row to the Control collection.
            ctrl.Rows.Add(hr);
            //create the map center lit box
            hr = new HtmlTableRow();
            //Create the first cell that contains a label
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Item number:"));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            // The value typed here is compared in the web part both with the list item ID and with
            // each item's ID string.
            _txtMapCentre = new InputFormTextBox();
            _txtMapCentre.ReadOnly = false;
            hc.Controls.Add(_txtMapCentre);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);
            // The table built so far, holding the list selector and item number, goes inside
            // _divList so makeInvisible can hide it as one block.
            _divList.Controls.Add(ctrl);
            Controls.Add(_divList);


            //Create Div that contains the manual entry
            _divManual = new HtmlGenericControl("div");
            // A new table is started so the manual fields can live in their own div.
            ctrl = new HtmlTable();
            //Create the first cell that contains a label
            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Lat,Long: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txtManualMapCentre = new InputFormTextBox();
            _txtManualMapCentre.ReadOnly = false;
            hc.Controls.Add(_txtManualMapCentre);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Lat: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txtlat = new InputFormTextBox();
            _txtlat.ID = "txtLat";
            _txtlat.EnableViewState = false;
            hc.Controls.Add(_txtlat);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Long: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txtlong = new InputFormTextBox();
            _txtlong.ID = "txtLong";
            _txtlong.EnableViewState = false;
            hc.Controls.Add(_txtlong);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Title: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txttitle = new InputFormTextBox();
            // Multi-line, because in single-point mode the title becomes the HTML shown in the
            // marker's info window.
            _txttitle.TextMode = TextBoxMode.MultiLine;
            _txttitle.Width = new Unit(398);
            _txttitle.Height = new Unit(60);
            _txttitle.ID = "txtTitle";
            _txttitle.EnableViewState = false;
            hc.Controls.Add(_txttitle);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("Image URL: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txtimageURL = new InputFormTextBox();
            _txtimageURL.Width = new Unit(263);
            _txtimageURL.ID = "txtImageURL";
            _txtimageURL.EnableViewState = false;
            hc.Controls.Add(_txtimageURL);
            hr.Cells.Add(hc);
            ctrl.Rows.Add(hr);
            _divManual.Controls.Add(ctrl);
            Controls.Add(_divManual);




            // This third table is added directly to Controls, outside both divs, so the API key,
            // map type and zoom stay visible in either mode.
            HtmlTable ctrl2 = new HtmlTable();
            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.Style.Add("width", "25%");
            hc.Controls.Add(new LiteralControl("API Key: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            hc.Style.Add("width", "75%");
            _txtAPIKey = new InputFormTextBox();
            _txtAPIKey.ReadOnly = false;
            hc.Controls.Add(_txtAPIKey);
            hr.Cells.Add(hc);
            ctrl2.Rows.Add(hr);

            hr = new HtmlTableRow();

            hc = new HtmlTableCell();
            hc.ColSpan = 2;
            // Reassigns _lblText; the first label stays in the control tree but the field now
            // points to this one.
            _lblText = new Label();
            _lblText.Text = "Choose map layout";
            hc.Controls.Add(_lblText);
            hr.Cells.Add(hc);
            ctrl2.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.ColSpan = 1;
            hc.Controls.Add(new LiteralControl("Maptype: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            _ddlTypeOfView = new Microsoft.SharePoint.WebControls.WebAttributeDropdown();
            // Google Maps v2 JavaScript map type constants. The web part writes the chosen one
            // unquoted into map.setMapType after checking it with jsToken.
            string[] mapTypes = { "G_HYBRID_MAP",
                              "G_NORMAL_MAP",
                              "G_SATELLITE_MAP"};
            _ddlTypeOfView.Items = mapTypes;
            _ddlTypeOfView.ClientIDMode = System.Web.UI.ClientIDMode.AutoID;
            _ddlTypeOfView.CssClassDropdown = "ms-input";
            hc.Controls.Add(_ddlTypeOfView);
            hr.Cells.Add(hc);
            ctrl2.Rows.Add(hr);

            hr = new HtmlTableRow();
            hc = new HtmlTableCell();
            hc.ColSpan = 1;
            hc.Controls.Add(new LiteralControl("Zoom: "));
            hr.Cells.Add(hc);

            hc = new HtmlTableCell();
            _ddlZoom = new Microsoft.SharePoint.WebControls.WebAttributeDropdown();
            // The zoom levels 1 to 15 are passed straight into map.setCenter as its zoom argument.
            string[] zoomLevels = { "1",
                              "2",
                              "3",
                              "4",
                              "5",
                              "6",
                              "7",
                              "8",
                              "9",
                              "10",
                              "11",
                              "12",
                              "13",
                              "14",
                              "15"};
            _ddlZoom.Items = zoomLevels;
            _ddlZoom.ClientIDMode = System.Web.UI.ClientIDMode.AutoID;
            _ddlZoom.CssClassDropdown = "ms-input";
            hc.Controls.Add(_ddlZoom);
            hr.Cells.Add(hc);
            ctrl2.Rows.Add(hr);
            Controls.Add(ctrl2);
        }

        //(0) Call base class methods to ensure initialization
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
        }

        //(2) Load ViewState For this ToolPart.  On the initial trip, nothing will 
        //	be found.  On subsequent trips, the ViewState for our ToolPart will be there.
        protected override void LoadViewState(object savedState)
        {
            if (savedState != null)
            {
                base.LoadViewState(savedState);
            }
        }

    }
}
