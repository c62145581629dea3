/*
 * Renders a SharePoint web part that draws a Google Maps v2 map with markers, a sidebar of marker
 * links and a directions panel. The settings are shared, stored properties edited through
 * WSSMapsToolPart. isListUsed picks between two modes. In list mode the site's list is queried and
 * each item becomes a marker, using the stored column names for coordinates, title, image and
 * description. In single-point mode one marker is built from the single* values. Render writes a
 * stylesheet link and the map, side_bar and directions divs. It then writes the script built by
 * MapScript, which fills those divs by id. jsNumber and jsToken limit what stored values can reach
 * the generated JavaScript.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;
using System.Globalization;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Security;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.Utilities;
using System.Collections.Generic;


namespace VSeWSS.LANLETOR.WSS.GoogleMaps
{

    /// <summary>
    /// The fixed Guid attribute gives the class a stable COM identity for interop.
    /// </summary>
    [Guid("fdde34c4-41d8-494c-a21b-472524ce7e84")]
    public class WSSMapsWebPart : WebPart
    {
        #region Default Values

        //Default values And Other Constants
        private const string default_Text = "";

        #endregion

        #region Variables

        //The following strings get stored in the web part database
        public string strThe_Site;
        /// <summary>
        /// Each public field backs the property of the same name below. Every one starts as "" and
        /// holds the value SharePoint stores for the web part.
        /// </summary>
        public string strThe_List;
        public string strfieldLong;
        public string strfieldLat;
        public string strfieldTitle;
        public string strfieldImage;
        public string strfieldDescription;
        public string strdefaultImageURL;
        public string strAPIKey;
        public string strsingleLat;
        public string strsingleLong;
        public string strsingleTitle;
        public string strsingleImageURL;
        public string strMapCentre;
        public string strZoom;
        public string strMapType;
        /// <summary>
        /// getMapCentre sets these two fields, and MapScript then uses them for the map's centre.
        /// Until getMapCentre sets them they are null, which jsNumber turns into "0".
        /// </summary>
        private String strMapCentre_lat;
        private String strMapCentre_long;
        private SPSecurity.CodeToRunElevated code;

#endregion

        #region Constructor

        /// <summary>
        /// Every stored setting starts as "". isListUsed therefore returns false, and the tool
        /// part's SyncChanges sees all single* values empty.
        /// </summary>
        public WSSMapsWebPart()
        {

            //sets the defaults for the above variables.
            this.strThe_Site = default_Text;
            this.strThe_List = default_Text;
            this.strfieldLong = default_Text;
            this.strfieldLat = default_Text;
            this.strfieldTitle = default_Text;
            this.strfieldImage = default_Text;
            this.strfieldDescription = default_Text;
            this.strdefaultImageURL = default_Text;
            this.strAPIKey = default_Text;
            this.strsingleLat = default_Text;
            this.strsingleLong = default_Text;
            this.strsingleTitle = default_Text;
            this.strsingleImageURL = default_Text;
            this.strMapCentre = default_Text;
            this.strZoom = default_Text;
            this.strMapType = default_Text;

        }
        #endregion

       #region Developer properties
        /// <summary>
        /// The properties are Browsable(false), so the default property pane hides them and they
        /// are edited only through the custom tool part. Storage.Shared keeps one value for all
        /// users.
        /// </summary>
        [WebPartStorage(Storage.Shared),
        DefaultValue(""), Bindable(true), Browsable(false), Category("Text"),
		Description("Site location where the list is."),
		FriendlyName("The_Site")]
		public string the_site
		{
			// Passed to OpenWeb to open the web that holds the list. The tool part fills it from
			// ListSelector.SelectedWebId.
			get { return strThe_Site; }
			set { strThe_Site = value; }
		}

        [Description("Location of the List."), DefaultValue(""), Browsable(false),
		WebPartStorage(Storage.Shared), Category("Text"), Bindable(true),
		FriendlyName("The_List")]
		public string the_list
		{
			// Used as the key into the opened web's Lists collection. The tool part fills it from
			// ListSelector.SelectedListId.
			get { return strThe_List; }
			set { strThe_List = value; }
		}

        [Browsable(false), Bindable(true), FriendlyName("fieldLong"), Category("Text"), Description("Field holding the Long."),
		WebPartStorage(Storage.Shared), DefaultValue("")]
		public string fieldLong
		{
			// In list mode this holds a column name, not a coordinate. Each item's value in that
			// column goes through jsNumber.
			get { return strfieldLong; }
			set { strfieldLong = value; }
		}


        [WebPartStorage(Storage.Shared), Bindable(true), FriendlyName("fieldLat"), DefaultValue(""), Browsable(false), Description("Field holding the Lat."), Category("Text")]
		public string fieldLat
		{
			get { return strfieldLat; }
			set { strfieldLat = value; }
		}

        [Category("Text"), WebPartStorage(Storage.Shared), Bindable(true), FriendlyName("fieldTitle"), Description("Field holding the building title."), DefaultValue(""), Browsable(false)]
		public string fieldTitle
		{
			// Column used for marker titles, for the sort order of both list queries, and for the
			// labels in the site drop-down.
			get { return strfieldTitle; }
			set { strfieldTitle = value; }
		}

        [Bindable(true), Browsable(false), WebPartStorage(Storage.Shared), Category("Text"), FriendlyName("fieldImage"), Description("Image field."), DefaultValue("")]
		public string fieldImage
		{
			// If this is empty, or an item's value in this column is null, MapScript uses
			// defaultImageURL, or no image when that is empty too.
			get { return strfieldImage; }
			set { strfieldImage = value; }
		}

        [DefaultValue(""), WebPartStorage(Storage.Shared), Description("Description field."), FriendlyName("fieldDescription"), Browsable(false), Category("Text"), Bindable(true)]
		public string fieldDescription
		{
			// When set, the item's text in this column goes through removeformatting and becomes
			// an extra row in the info window.
			get { return strfieldDescription; }
			set { strfieldDescription = value; }
		}

        [DefaultValue(""), WebPartStorage(Storage.Shared), Description("Default Image Location."), Category("Text"), FriendlyName("defaultImageURL"), Bindable(true), Browsable(false)]
		public string defaultImageURL
		{
			get { return strdefaultImageURL; }
			set { strdefaultImageURL = value; }
		}

        [Category("Text"), FriendlyName("APIKey"), Bindable(true), WebPartStorage(Storage.Shared), DefaultValue(""), Browsable(false), Description("Google Maps API Key.")]
		public string APIKey
		{
			// Inserted URL-encoded into the query string of the Maps API script tag.
			get { return strAPIKey; }
			set { strAPIKey = value; }
		}

        [Category("Text"), WebPartStorage(Storage.Shared), DefaultValue(""), Browsable(false), Bindable(true), Description("Lat for a single point"), FriendlyName("singleLat")]
		public string singleLat
		{
			get { return strsingleLat; }
			set { strsingleLat = value; }
		}

        [Category("Text"), FriendlyName("singleLong"), DefaultValue(""), WebPartStorage(Storage.Shared), Bindable(true), Browsable(false), Description("Long for a single point.")]
		public string singleLong
		{
			get { return strsingleLong; }
			set { strsingleLong = value; }
		}

        [FriendlyName("singleTitle"), Description("Single Point title."), Bindable(true), WebPartStorage(Storage.Shared), DefaultValue(""), Browsable(false), Category("Text")]
		public string singleTitle
		{
			get { return strsingleTitle; }
			set { strsingleTitle = value; }
		}

        [Category("Text"), DefaultValue(""), Bindable(true), Browsable(false), Description("Location of the image for a single point."), FriendlyName("singleImageURL"), WebPartStorage(Storage.Shared)]
		public string singleImageURL
		{
			get { return strsingleImageURL; }
			set { strsingleImageURL = value; }
		}

        [Category("Text"), Browsable(false), Bindable(true), FriendlyName("MapCentre"), WebPartStorage(Storage.Shared), DefaultValue(""), Description("If a list is used, this has the centre point in it.")]
		public string MapCentre
		{
			// In list mode this is the ID of the list item used as the map centre. It is also the
			// ID whose info window opens automatically.
			get { return strMapCentre; }
			set { strMapCentre = value; }
		}

        [Browsable(false), WebPartStorage(Storage.Shared), DefaultValue(""), Category("Text"), Description("Holds the Zoom level."), Bindable(true), FriendlyName("Zoom")]
		public string Zoom
		{
			// Written unquoted into the script through jsToken, so any value other than letters,
			// digits and underscores becomes "".
			get { return strZoom; }
			set { strZoom = value; }
		}

        [WebPartStorage(Storage.Shared), Description("Holds the type of map, hybrid, normal or satellite."), DefaultValue(""), Category("Text"), Browsable(false), Bindable(true), FriendlyName("MapType")]
		public string MapType
		{
			get { return strMapType; }
			set { strMapType = value; }
		}
		#endregion
	
        #region "Web Part Events"
        /// <summary>
        /// Calling MapScript here runs getMapCentre, which sets the centre fields. The string it
        /// returns is not kept. Render calls MapScript again and writes that result.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            //Make Use of the existing Rendering Events
            //Allows You To Set Variable Values To Be Used By The Other Methods
            MapScript();

            base.OnPreRender(e);
        }

        /// <summary>
        /// Fills strMapCentre_lat and strMapCentre_long. In list mode it queries for the item whose
        /// ID equals MapCentre and reads its lat and long columns. For example, MapCentre "7"
        /// matches item 7, and that item's fieldLat value becomes the centre latitude. If no item
        /// matches, the fields keep their previous values.
        /// </summary>
        protected void getMapCentre()
        {
            if (this.isListUsed() == true)
            using (SPWeb w = SPControl.GetContextSite(this.Context).OpenWeb(this.the_site))
            {

                SPList l;
                SPListItemCollection i;
                SPQuery q;
                l = w.Lists[this.the_list];
                q = new SPQuery();
                // The CAML query escapes MapCentre as XML, so it compares the Counter-typed ID
                // field with that text.
                string q1 = "<Where><Eq><FieldRef Name=\"ID\" /><Value Type=\"Counter\">" + System.Security.SecurityElement.Escape(this.MapCentre) + "</Value></Eq></Where>";
                q.Query = q1;

                i = l.GetItems(q);

                if (i.Count > 0)
                {
                    this.strMapCentre_lat = Convert.ToString(i[0][this.fieldLat]);
                    this.strMapCentre_long = Convert.ToString(i[0][this.fieldLong]);
                }
            }
            else
            {
                // In single-point mode the map is centred on the stored single point itself.
                this.strMapCentre_lat = this.singleLat;
                this.strMapCentre_long = this.singleLong;
            }

        }

        /// <summary>
        /// Builds the script block that draws the map. It loads the API, defines the createMarker,
        /// myclick, tohere, fromhere and getDirections functions, and creates the map. It then adds
        /// one marker per list item, or one single point, and schedules the timed calls that settle
        /// the view. Everything inside runs only when GBrowserIsCompatible returns true.
        /// </summary>
        private String MapScript()
        {
            string doimage;
            StringBuilder sb = new StringBuilder();
            String sMarkers;
            SPList l;
            SPListItemCollection i2;
            SPQuery q;
            string q1;



            // The API key is URL-encoded because it is placed inside the script tag's query
            // string.
            sb.Append("<script type=\"text/javascript\" language=\"javascript\" src=\"http://maps.google.com/maps?file=api&amp;v=2&amp;key=" + System.Web.HttpUtility.UrlEncode(this.APIKey) + "\"></script>" + Environment.NewLine + Environment.NewLine);


            sb.Append("<script language=\"javascript\" type=\"text/javascript\">" + Environment.NewLine + Environment.NewLine);
            sb.Append("//<![CDATA[" + Environment.NewLine + Environment.NewLine);
            sb.Append("if (GBrowserIsCompatible()) {" + Environment.NewLine);

            //Start of script
            sb.Append("var side_bar_html = \"\";" + Environment.NewLine);
            sb.Append("var gmarkers = [];" + Environment.NewLine);
            sb.Append("var htmls = [];" + Environment.NewLine);
            sb.Append("var to_htmls = [];" + Environment.NewLine);
            sb.Append("var from_htmls = [];" + Environment.NewLine);
            sb.Append("var i=0;" + Environment.NewLine);
            sb.Append("function createMarker(point,name,html) {" + Environment.NewLine);
            sb.Append("var marker = new GMarker(point);" + Environment.NewLine);

            // createMarker builds two variants of the info window. to_htmls[i] has the destination
            // fixed to this marker in a hidden daddr input. from_htmls[i] has the start fixed in a
            // hidden saddr input. Each hidden value has the form "name@lat,lng".
            sb.Append("to_htmls[i] = html + '<br/> Directions: ");
            sb.Append("<strong>To Here</strong> - <A href=\"javascript:fromhere(' + i + ')\">From Here</a><br/>");
            sb.Append(" Address: <br/>");
            if (this.isListUsed() == true)
            {
                sb.Append("One of our sites<br/>");
                // The drop-down HTML is ECMAScript-encoded because it is placed inside a
                // single-quoted JavaScript string literal.
                sb.Append(SPHttpUtility.EcmaScriptStringLiteralEncode(this.createDDL()));
                sb.Append(" OR </br>");
            }
            sb.Append("Enter an address: <br/>");
            sb.Append("<input type=\"text\" size=\"20\" maxlength=\"40\" id=\"saddr\" name=\"saddr\" value=\"\" />");
            sb.Append("<input value=\"Get Directions\" type=\"Button\" onclick=\"javascript:getDirections();\" />");
            sb.Append("<input type=\"hidden\" id=\"daddr\" name=\"daddr\" value=\"' + name+ \"@\" + point.lat() + ',' + point.lng() + '\" />';" + Environment.NewLine);

            sb.Append("from_htmls[i] = html + '<br/> Directions: ");
            sb.Append("<A href=\"javascript:tohere(' + i + ')\">To Here</a> - <strong>From Here</strong><br/>");
            sb.Append(" Address: <br/>");
            if (this.isListUsed() == true)
            {
                sb.Append("One of our sites<br/>");
                sb.Append(SPHttpUtility.EcmaScriptStringLiteralEncode(this.createDDL()));
                sb.Append(" OR </br>");
            }
            sb.Append("Enter an address: <br/>");
            sb.Append("<input type=\"text\" size=\"20\" maxlength=\"40\" id=\"daddr\" name=\"daddr\" value=\"\" />");
            sb.Append("<input value=\"Get Directions\" type=\"Button\" onclick=\"javascript:getDirections();\"/>");
            sb.Append("<input type=\"hidden\" id=\"saddr\" name=\"saddr\" value=\"' + name + \"@\" + point.lat() + ',' + point.lng() + '\" />';" + Environment.NewLine);

            sb.Append("html = html + '<br />Directions: <a href=\"javascript:tohere(' + i + ')\">To Here</a> - <a href=\"javascript:fromhere(' + i + ')\">From Here</a>';" + Environment.NewLine + Environment.NewLine);

            sb.Append("GEvent.addListener(marker, \"click\", function() {" + Environment.NewLine);
            sb.Append("marker.openInfoWindowHtml(html);" + Environment.NewLine);
            sb.Append("});" + Environment.NewLine);
            sb.Append("gmarkers[i] = marker;" + Environment.NewLine);
            sb.Append("htmls[i] = html;" + Environment.NewLine);
            // Each call appends one sidebar link and uses i as the marker's index before
            // incrementing it. Marker indexes therefore follow the order in which createMarker is
            // called.
            sb.Append("side_bar_html += '<a href=\"javascript:myclick(' + i + ')\">' + name + '</a><br>';");
            sb.Append("i++;" + Environment.NewLine);
            sb.Append("return marker;}" + Environment.NewLine + Environment.NewLine);
            sb.Append("function myclick(i){GEvent.trigger(gmarkers[i],\"click\");}" + Environment.NewLine);
            sb.Append("function tohere(i){gmarkers[i].openInfoWindowHtml(to_htmls[i]);}" + Environment.NewLine);
            sb.Append("function fromhere(i){gmarkers[i].openInfoWindowHtml(from_htmls[i]);}" + Environment.NewLine + Environment.NewLine);

            sb.Append("function getDirections() {" + Environment.NewLine);
            sb.Append("var saddr = document.getElementById(\"saddr\").value;" + Environment.NewLine);
            sb.Append("var daddr = document.getElementById(\"daddr\").value;" + Environment.NewLine);
            if (this.isListUsed() == true)
            {
                // In list mode the chosen site also feeds the directions request. In the "to here"
                // window, saddr is typed, daddr is the hidden marker value, and picking a site
                // gives "from site to marker". With no site picked, the route is "from typed
                // address to marker".
                sb.Append("var ddlSites = document.getElementById(\"ddlSites\").value;" + Environment.NewLine);
                sb.Append("if (ddlSites==\"\") {" + Environment.NewLine);
                sb.Append("gdir.load('from: ' + saddr + ' to: ' + daddr);" + Environment.NewLine);
                sb.Append("}else if (daddr==\"\"){ " + Environment.NewLine);
                sb.Append("gdir.load('from: ' + saddr + ' to: ' + ddlSites);" + Environment.NewLine);
                sb.Append("}else { " + Environment.NewLine);
                sb.Append("gdir.load('from: ' + ddlSites + ' to: ' + daddr);" + Environment.NewLine);
                sb.Append("}" + Environment.NewLine);
            }
            else
            {
                sb.Append("gdir.load('from: ' + saddr + ' to: ' + daddr);" + Environment.NewLine);
            }
            sb.Append("}" + Environment.NewLine);

            //set map centre

            this.getMapCentre();
            sb.Append("var map = new GMap2(document.getElementById(\"map\"));" + Environment.NewLine);
            sb.Append("map.addControl(new GLargeMapControl());" + Environment.NewLine);
            sb.Append("map.addControl(new GMapTypeControl());" + Environment.NewLine);
            sb.Append("map.setMapType(" + jsToken(this.MapType) + ");" + Environment.NewLine);
            sb.Append("map.setCenter(new GLatLng(" + jsNumber(this.strMapCentre_lat) + "," + jsNumber(this.strMapCentre_long) + ")," + jsToken(this.Zoom) + ");" + Environment.NewLine);
            sb.Append("var gdir=new GDirections(map, document.getElementById(\"directions\"));" + Environment.NewLine + Environment.NewLine);

            sMarkers = "";

            if (this.isListUsed() == true)
            using (SPWeb w = SPControl.GetContextSite(this.Context).OpenWeb(this.the_site))
            {
                l = w.Lists[this.the_list];
                q = new SPQuery();
                // The title column name is XML-escaped before it goes into the CAML OrderBy.
                // Markers, and so sidebar links, follow the title order.
                q1 = "<OrderBy><FieldRef Name=\"" + System.Security.SecurityElement.Escape(this.fieldTitle) + "\" /></OrderBy>";
                q.Query = q1;

                i2 = l.GetItems(q);

                String descriptionRow = "";
                int count = 0;

                foreach (SPListItem li in i2)
                {
                    // The title is HTML-encoded once here and reused in the alt text, the info
                    // window and the marker name.
                    string titleHtml = SPHttpUtility.HtmlEncode(Convert.ToString(li[this.fieldTitle]));
                    // Image choice: with no image column configured, the default image is used, or
                    // none if that is empty. With a column configured but an empty item value, the
                    // same fallback applies. Otherwise the item's own image URL is used.
                    if (string.IsNullOrEmpty(this.fieldImage))
                    {
                        if (string.IsNullOrEmpty(this.defaultImageURL))
                        {
                            doimage = "";
                        }
                        else
                        {
                            doimage = "<img src='" + SPHttpUtility.HtmlEncode(this.defaultImageURL) + "' alt='Image representing " + titleHtml + "' />";
                        }
                    }
                    else
                    {
                        if (li[this.fieldImage] == null)
                        {
                            if (string.IsNullOrEmpty(this.defaultImageURL))
                            {
                                doimage = "";
                            }
                            else
                            {
                                doimage = "<img src='" + SPHttpUtility.HtmlEncode(this.defaultImageURL) + "' alt='Image representing " + titleHtml + "' />";
                            }
                        }
                        else
                        {
                            doimage = "<img src='" + SPHttpUtility.HtmlEncode(Convert.ToString(li[this.fieldImage])) + "' alt='Image representing " + titleHtml + "' />";
                        }
                    }
                    if (!string.IsNullOrEmpty(this.fieldDescription))
                    {
                        // descriptionRow is only assigned when a description column is configured,
                        // so otherwise it stays "" for every item.
                        descriptionRow = "<tr><td colspan='2'>" + this.removeformatting(Convert.ToString(li[this.fieldDescription])) + "</td></tr>";
                    }
                    // jsNumber turns missing or non-numeric coordinates into 0, so a bad item is
                    // placed at 0,0 instead of breaking the script.
                    sb.Append("var point = new GLatLng(" + jsNumber(li[this.fieldLat]) + "," + jsNumber(li[this.fieldLong]) + ");" + Environment.NewLine);
                    sb.Append("var marker = createMarker(point, \"" + SPHttpUtility.EcmaScriptStringLiteralEncode(titleHtml) + "\",\"" + SPHttpUtility.EcmaScriptStringLiteralEncode("<table width='200px'><tr><td>" + doimage + "</td><td><strong>" + titleHtml + "</td></tr>" + descriptionRow + "</table>") + "\");" + Environment.NewLine);
                    sb.Append("map.addOverlay(marker);" + Environment.NewLine + Environment.NewLine);
                    // count rises in step with the script's i counter, so it is this marker's
                    // index. For the item whose ID equals MapCentre, myclick(count) opens its info
                    // window after 1000 ms.
                    if (li.ID.ToString() == this.MapCentre)
                    {
                        sMarkers = "setTimeout('myclick(" + count + ")','1000');";
                    }

                    count++;
                    //This is the end of the markerdatapoint loop
                }
            }
            else
            {
                if (string.IsNullOrEmpty(this.singleImageURL))
                {
                    doimage = "";
                }
                else
                {
                    doimage = "<img src='" + SPHttpUtility.HtmlEncode(this.singleImageURL) + "' alt='Image representing " + SPHttpUtility.HtmlEncode(this.singleTitle) + "' />";
                }
                sb.Append("var point = new GLatLng(" + jsNumber(this.singleLat) + "," + jsNumber(this.singleLong) + ");" + Environment.NewLine);
                sb.Append("var marker = createMarker(point, \"" + SPHttpUtility.EcmaScriptStringLiteralEncode(SPHttpUtility.HtmlEncode(this.singleTitle)) + "\",\"" + SPHttpUtility.EcmaScriptStringLiteralEncode("<table width='200px'><tr><td>" + doimage + "</td><td><strong>" + SPHttpUtility.HtmlEncode(this.singleTitle) + "</td></tr></table>") + "\");" + Environment.NewLine);
                sb.Append("map.addOverlay(marker);" + Environment.NewLine + Environment.NewLine);

                // The single point is the only marker created, so its index is 0.
                sMarkers = "setTimeout('myclick(0)','1000');";
            }


            //end of static datapoints

            sb.Append("document.getElementById(\"side_bar\").innerHTML = side_bar_html;" + Environment.NewLine);
            // The timers run in this order: checkResize at 500 ms, re-centring at 750 ms, then the
            // info window opening at 1000 ms.
            sb.Append("setTimeout('map.setCenter(new GLatLng(" + jsNumber(this.strMapCentre_lat) + "," + jsNumber(this.strMapCentre_long) + ")," + jsToken(this.Zoom) + ")','750');" + Environment.NewLine);
			sb.Append("setTimeout('map.checkResize()','500');" + Environment.NewLine);
            sb.Append(sMarkers + Environment.NewLine + Environment.NewLine);

            //End of script writer
            sb.Append("}" + Environment.NewLine + "//]]>" + Environment.NewLine);
            sb.Append("</script>" + Environment.NewLine);


            return sb.ToString();

        }

        /// <summary>
        /// Converts the value to text with the invariant culture and parses it as a float. It
        /// returns the result in round-trip format, or "0" when the value is null or does not
        /// parse. For example, "-106.65" gives "-106.65", while "35,5" gives "0" because thousands
        /// separators are not allowed.
        /// </summary>
        private static string jsNumber(object value)
        {
            double d;
            if (value != null && double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out d))
            {
                return d.ToString("R", CultureInfo.InvariantCulture);
            }
            return "0";
        }

        /// <summary>A map type constant or a zoom level reaches the script only as letters, digits and underscores.</summary>
        private static string jsToken(string value)
        {
            // For example, "G_HYBRID_MAP" and "12" pass unchanged, "" passes as "", and "a;b" or
            // null becomes "".
            return value != null && System.Text.RegularExpressions.Regex.IsMatch(value, @"\A\w*\z") ? value : "";
        }

        /// <summary>
        /// Removes CRLF pairs and replaces double quotes with single quotes in the description. Its
        /// output goes into a double-quoted JavaScript string and into HTML attributes written with
        /// single quotes.
        /// </summary>
        public string removeformatting(string htmlstring)
        {
            //Javascript Bug
            htmlstring = htmlstring.Replace("\r\n", "");
            htmlstring = htmlstring.Replace("\"", "'");

            return htmlstring;
        }

        /// <summary>
        /// Builds the "ddlSites" select that getDirections reads by id. The first option has an
        /// empty value, which getDirections treats as no site chosen. Each item's value is
        /// "title@lat,long", the same form as the hidden marker inputs, so either can be passed to
        /// the directions request.
        /// </summary>
        public string createDDL()
        {
            SPList l;
            SPListItemCollection i2;
            SPQuery q;
            string q1;
            StringBuilder sb = new StringBuilder();

            using (SPWeb w = SPControl.GetContextSite(this.Context).OpenWeb(this.the_site))
            {
                l = w.Lists[this.the_list];
                q = new SPQuery();
                q1 = "<OrderBy><FieldRef Name=\"" + System.Security.SecurityElement.Escape(this.fieldTitle) + "\" /></OrderBy>";
                q.Query = q1;

                i2 = l.GetItems(q);

                sb.Append("<select id=\"ddlSites\" name=\"ddlSites\">");
                sb.Append("<option value=\"\">Pick one</option>");

                foreach (SPListItem i in i2)
                {
                    sb.Append("<option value=\"" + SPHttpUtility.HtmlEncode(Convert.ToString(i[this.fieldTitle]) + "@" + Convert.ToString(i[this.fieldLat]) + "," + Convert.ToString(i[this.fieldLong])) + "\">" + SPHttpUtility.HtmlEncode(Convert.ToString(i[this.fieldTitle])) + "</option>");
                }
            }

            sb.Append("</select>");

            return sb.ToString();
        }

        /// <summary>
        /// Both values must be non-empty. The tool part's ApplyChanges clears both in single-point
        /// mode, so this returns false there.
        /// </summary>
        public bool isListUsed()
        {
            //this function checks to see if the list and site are not null,
            //if they have valid values then return true.
            if (string.IsNullOrEmpty(this.the_list) | string.IsNullOrEmpty(this.the_site))
            {
                return false;
            }
            else
            {
                return true;
            }


        }
        #endregion
        
        #region "Rendering Methods"

        
        /// <summary>
        /// The three divs are written before the script because the inline script looks them up by
        /// id as soon as it runs. The stylesheet link comes first so its rules apply to those divs.
        /// </summary>
        protected override void Render(System.Web.UI.HtmlTextWriter writer)
        {
            System.Web.UI.HtmlControls.HtmlGenericControl css = new System.Web.UI.HtmlControls.HtmlGenericControl();
            css.Attributes.Add("type", "text/css");
            css.Attributes.Add("rel", "stylesheet");
            css.Attributes.Add("href", "/Style Library/mapswebpart.css");

            css.TagName = "link";
            css.RenderControl(writer);

            writer.WriteBeginTag("div");
            writer.WriteAttribute("ID", "map");
            writer.Write(System.Web.UI.HtmlTextWriter.TagRightChar);
            writer.WriteEndTag("div");

            writer.WriteBeginTag("div");
            writer.WriteAttribute("ID", "side_bar");
            writer.Write(System.Web.UI.HtmlTextWriter.TagRightChar);
            writer.WriteEndTag("div");

            writer.WriteBeginTag("div");
            writer.WriteAttribute("ID", "directions");
            writer.Write(System.Web.UI.HtmlTextWriter.TagRightChar);
            writer.WriteEndTag("div");

            writer.Write(this.MapScript());

            base.Render(writer);
              
        }




        /// <summary>
        /// Returns the tool parts in pane order: the standard web part settings, the custom map
        /// settings part, and the custom property part.
        /// </summary>
        public override ToolPart[] GetToolParts()
        {

            CustomPropertyToolPart other = new CustomPropertyToolPart();
            ToolPart[] toolparts = new ToolPart[3];
            WebPartToolPart wptp = new WebPartToolPart();
            toolparts[0] = wptp;
            toolparts[1] = new VSeWSS.WSSMapsToolPart();
            toolparts[2] = other;

            return toolparts;

        }

        protected override void CreateChildControls()
        {
            base.CreateChildControls();
        }
        #endregion
    }
}
