/*
 * Tests drive the maps web part end to end through Site. Each test stores settings for the page in
 * the shared host, then fetches or posts the page and checks its HTML, its generated script and
 * its tool pane controls. Edit-view tests read the form with Site.Form and find each control by
 * the label before it with Site.NameAfter. They post back either with __EVENTTARGET set, which
 * raises a control's postback, or with a ToolPane button named, which applies the settings. Stored
 * settings outlive a test, so every test stores its own first. One test runs the page's script in
 * headless Chromium.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text.RegularExpressions;
using SharePointHost;
using Xunit;

namespace VSeWSS.Tests
{
    /// <summary>What the C# web part does, each as a person uses it through the host.</summary>
    public class WSSMapsWebPartTests
    {
        /// <summary>
        /// Captures the title passed to each createMarker call, so the sequence of matches is the
        /// order in which markers are drawn.
        /// </summary>
        private static readonly Regex Marker = new Regex("createMarker\\(point, \"([^\"]*)\"");

        [Fact]
        public void SinglePointPageShowsTheStoredPoint()
        {
            string html = Site.Show(new Dictionary<string, string>
            {
                { "APIKey", "KEY9" }, { "Zoom", "11" }, { "MapType", "G_HYBRID_MAP" }, { "singleLat", "55.9533" }, { "singleLong", "-3.1883" },
                { "singleTitle", "Castle & Gate" }, { "singleImageURL", "/Style Library/castle.png" },
            }).Html;

            Assert.Contains("href=\"/Style Library/mapswebpart.css\"", html);
            Assert.Equal(200, Site.Host.Get("/Style Library/mapswebpart.css").Status);
            Assert.Contains("<div ID=\"map\"></div><div ID=\"side_bar\"></div><div ID=\"directions\"></div>", html);
            Assert.Contains("src=\"http://maps.google.com/maps?file=api&amp;v=2&amp;key=KEY9\"", html);
            Assert.Contains("map.setMapType(G_HYBRID_MAP);", html);
            Assert.Contains("map.setCenter(new GLatLng(55.9533,-3.1883),11);", html);
            Assert.Equal(new[] { "Castle \\u0026amp; Gate" }, Marker.Matches(html).Cast<Match>().Select(m => m.Groups[1].Value));
            Assert.Contains("\\u003cimg src=\\'/Style Library/castle.png\\'", html);
            // With a single point, marker 0 is opened a second after load.
            Assert.Contains("setTimeout('myclick(0)','1000');", html);
        }

        [Fact]
        public void ListPageShowsEveryItemInTitleOrderAndOpensTheCentre()
        {
            string html = Site.Show(Site.Places()).Html;

            // Markers come in title order, not item order: Library is item 3 but third by title.
            Assert.Equal(new[] { "Depot", "Harbour Office", "Library", "Town Hall" }, Marker.Matches(html).Cast<Match>().Select(m => m.Groups[1].Value));
            Assert.Contains("\\u003cimg src=\\'/Style Library/images/depot.jpg\\' alt=\\'Image representing Depot\\'", html);
            // Library has no picture, so the default image URL fills in.
            Assert.Contains("\\u003cimg src=\\'/Style Library/default.png\\' alt=\\'Image representing Library\\'", html);
            Assert.Contains("colspan=\\'2\\'\\u003eOpen daily, 9 to 5", html);
            Assert.Contains("One of our sites", html);
            Assert.Contains("<input type=\"hidden\" id=\"daddr\" name=\"daddr\"", html);
            Assert.Contains("<input type=\"hidden\" id=\"saddr\" name=\"saddr\"", html);
            // The directions value keeps the list's text for the longitude, -0.1270, while
            // setCenter prints the parsed number, -0.127.
            Assert.Contains("value=\\\"Library@51.5194,-0.1270\\\"", html);
            Assert.Contains("map.setCenter(new GLatLng(51.5194,-0.127),14);", html);
            // Markers count from 0, so Library, the centre and third by title, is opened with
            // myclick(2).
            Assert.Contains("setTimeout('myclick(2)','1000');", html);
        }

        [Fact]
        public void EditViewLoadsTheStoredSettingsAndTheStoredList()
        {
            string html = Site.Show(Site.Places(), "?edit=1").Html;

            Assert.Contains("<h3 class=\"ms-TPHeader\">Map Options</h3>", html);
            Assert.Equal(3, Regex.Matches(html, "ms-TPHeader").Count);
            // Form gives each control's value as it would be posted, and NameAfter picks the
            // control that follows a label, so this reads the site box.
            Assert.Equal("offices", Site.Form(html)[Site.NameAfter(html, "Relative path to Site")]);
            // A * marks the stored choice, and the options are the five columns of the list
            // Places.
            Assert.Equal("Title*,Latitude,Longitude,Picture,Description", Site.Options(html, "Name of the Building"));
            Assert.Equal("Title,Latitude*,Longitude,Picture,Description", Site.Options(html, "'Latitude'?"));
            Assert.Equal("Title,Latitude,Longitude,Picture,Description*", Site.Options(html, "HTML description"));
            Assert.Equal("1,2,3*,4", Site.Options(html, "centre the map on"));
            Assert.Equal("G_NORMAL_MAP*,G_HYBRID_MAP,G_SATELLITE_MAP", Site.Options(html, "Map Type"));
        }

        [Fact]
        public void TypingAListNameFillsTheDropdownsOnPostback()
        {
            string html = Site.Show(new Dictionary<string, string>(), "?edit=1").Html;
            Assert.Equal("", Site.Options(html, "Name of the Building"));
            NameValueCollection form = Site.Form(html);
            form[Site.NameAfter(html, "Relative path to Site")] = "offices";
            form[Site.NameAfter(html, "List Name")] = "Places";
            // Naming the list box in __EVENTTARGET makes ASP.NET treat the post as that control's
            // own postback, so the columns are reloaded without Apply.
            form["__EVENTTARGET"] = Site.NameAfter(html, "List Name");

            html = Site.Host.Post(Site.Page + "?edit=1", form).Html;

            Assert.Equal("Title,Latitude,Longitude,Picture,Description", Site.Options(html, "'Longitude'?"));
            Assert.Equal("1,2,3,4", Site.Options(html, "centre the map on"));
        }

        [Fact]
        public void RetypingOrClearingTheListNameRefillsOrEmptiesTheDropdowns()
        {
            string html = Site.Show(Site.Places(), "?edit=1").Html;
            NameValueCollection form = Site.Form(html);
            form["__EVENTTARGET"] = Site.NameAfter(html, "List Name");

            // The lowercase name still finds the list Places.
            form[Site.NameAfter(html, "List Name")] = "places";
            string retyped = Site.Host.Post(Site.Page + "?edit=1", form).Html;
            Assert.Equal("Title,Latitude,Longitude,Picture,Description", Site.Options(retyped, "'Longitude'?"));
            Assert.Equal("1,2,3,4", Site.Options(retyped, "centre the map on"));

            // An empty list name empties the dropdowns instead of failing the page.
            form[Site.NameAfter(html, "List Name")] = "";
            Reply cleared = Site.Host.Post(Site.Page + "?edit=1", form);
            Assert.Equal(200, cleared.Status);
            Assert.Equal("", Site.Options(cleared.Html, "Name of the Building"));
        }

        [Fact]
        public void EditViewOpensWhenAStoredChoiceIsNoLongerThere()
        {
            Dictionary<string, string> settings = Site.Places();
            // No item 99 exists, yet the view opens and lists items 1 to 4 with none marked.
            settings["MapCentre"] = "99";
            Assert.Equal("1,2,3,4", Site.Options(Site.Show(settings, "?edit=1").Html, "centre the map on"));

            Reply reply = Site.Show(new Dictionary<string, string> { { "fieldTitle", "Title" } }, "?edit=1");
            Assert.Equal(200, reply.Status);
            Assert.Equal("", Site.Options(reply.Html, "Name of the Building"));
        }

        [Fact]
        public void ApplyStoresTheSettingsThatThePageThenShows()
        {
            string html = Site.Show(Site.Places(), "?edit=1").Html;
            NameValueCollection form = Site.Form(html);
            // The control after this label is the API key box, as the key=NEWKEY check below
            // shows.
            form[Site.NameAfter(html, "in a New Window")] = "NEWKEY";
            form[Site.NameAfter(html, "Zoom Level")] = "8";
            form[Site.NameAfter(html, "Map Type")] = "G_SATELLITE_MAP";
            // Item 4 is Depot, first by title, which is why myclick(0) is expected.
            form[Site.NameAfter(html, "centre the map on")] = "4";
            form[Site.NameAfter(html, "Find a default image")] = "";
            // ToolPane$Apply is the Apply button's name inside the ToolPane container, so posting
            // it raises Apply.
            form["ToolPane$Apply"] = "Apply";

            // Apply answers 200 on the edit view, whereas OK redirects.
            Assert.Equal(200, Site.Host.Post(Site.Page + "?edit=1", form).Status);
            html = Site.Host.Get(Site.Page).Html;

            Assert.Contains("key=NEWKEY\"", html);
            Assert.Contains("map.setMapType(G_SATELLITE_MAP);", html);
            Assert.Contains("map.setCenter(new GLatLng(51.4975,-0.1357),8);", html);
            Assert.Contains("setTimeout('myclick(0)','1000');", html);
            Assert.DoesNotContain("default.png", html);
        }

        [Fact]
        public void OkStoresASinglePointWhoseTitleHoldsMarkup()
        {
            string html = Site.Show(new Dictionary<string, string>(), "?edit=1").Html;
            NameValueCollection form = Site.Form(html);
            form[Site.NameAfter(html, "Location's Title")] = "Smith <b>and</b> Sons";
            form[Site.NameAfter(html, "Location's 'Latitude'")] = "52.2";
            form[Site.NameAfter(html, "Location's 'Longitude'")] = "0.12";
            form["ToolPane$OK"] = "OK";

            Reply reply = Site.Host.Post(Site.Page + "?edit=1", form);
            // OK redirects to the page's path without ?edit=1.
            Assert.Equal(302, reply.Status);
            Assert.Equal(Site.Page, reply.Location);
            html = Site.Host.Get(Site.Page).Html;

            Assert.Contains("map.setCenter(new GLatLng(52.2,0.12),", html);
            Assert.Equal(new[] { "Smith \\u0026lt;b\\u0026gt;and\\u0026lt;/b\\u0026gt; Sons" }, Marker.Matches(html).Cast<Match>().Select(m => m.Groups[1].Value));
        }

        [Fact]
        public void InChromiumTheSideBarIsFilledAndTheCentreIsOpen()
        {
            // Chromium fetches the page itself, so the settings are stored directly rather than
            // through Show.
            Site.Host.Store(Site.Page, Site.Places());

            string dom = Site.Chromium(Site.Page);

            // The side bar is filled by the page's script, so it exists only in the DOM that
            // Chromium dumps, where the ID attribute is lower case.
            Assert.Contains("<div id=\"side_bar\"><a href=\"javascript:myclick(0)\">Depot</a><br><a href=\"javascript:myclick(1)\">Harbour Office</a><br><a href=\"javascript:myclick(2)\">Library</a><br><a href=\"javascript:myclick(3)\">Town Hall</a><br></div>", dom);
            // The open info window is Library's, opened by myclick(2) through the Maps API that
            // the host serves from /maps.
            Assert.Matches("<div class=\"gmap-info open\"><table width=\"200px\"><tbody><tr><td><img src=\"/Style Library/default.png\" alt=\"Image representing Library\"", dom);
        }

        [Fact]
        public void MapTypeZoomAndKeyReachThePageOnlyInTheirOwnForm()
        {
            // Each value is stored as a person might type it, not in the form the page expects.
            string html = Site.Show(new Dictionary<string, string>
            {
                { "APIKey", "\"KEY9\"" }, { "Zoom", "14 - Town Level" }, { "MapType", "Hybrid Map" }, { "singleLat", "55.9533" }, { "singleLong", "-3.1883" },
            }).Html;

            // The key is URL-encoded into the script address, so its quotes become %22.
            Assert.Contains("key=%22KEY9%22\"></script>", html);
            // A map type that is not a G_ constant is dropped, and the text zoom is dropped the
            // same way.
            Assert.Contains("map.setMapType();", html);
            Assert.Contains("map.setCenter(new GLatLng(55.9533,-3.1883),);", html);
            Assert.Contains("setTimeout('map.setCenter(new GLatLng(55.9533,-3.1883),)','750');", html);
        }

        [Fact]
        public void ListPageDrawsItemsWithoutTheCentreItemOrADescription()
        {
            Dictionary<string, string> settings = Site.Places();
            settings["MapCentre"] = "99";
            // The description column is pointed at Picture, which Library leaves empty.
            settings["fieldDescription"] = "Picture";

            string html = Site.Show(settings).Html;

            Assert.Equal(new[] { "Depot", "Harbour Office", "Library", "Town Hall" }, Marker.Matches(html).Cast<Match>().Select(m => m.Groups[1].Value));
            Assert.Contains("Library\\u003c/td\\u003e\\u003c/tr\\u003e\\u003ctr\\u003e\\u003ctd colspan=\\'2\\'\\u003e\\u003c/td\\u003e", html);
            // Without the centre item, no info window is opened.
            Assert.DoesNotContain("setTimeout('myclick(", html);
        }

        [Fact]
        public void LatitudeThatIsNotANumberIsDrawnAtZero()
        {
            string html = Site.Show(new Dictionary<string, string> { { "singleLat", "north" }, { "singleLong", "-3.1883" }, { "Zoom", "11" } }).Html;

            // The non-numeric latitude becomes 0 rather than failing the page.
            Assert.Contains("var point = new GLatLng(0,-3.1883);", html);
        }

        [Fact]
        public void PicturesFallBackToTheDefaultImageOrToNone()
        {
            Dictionary<string, string> settings = Site.Places();
            // With no picture column, all four items get the default image.
            settings["fieldImage"] = "";
            string html = Site.Show(settings).Html;
            Assert.Equal(4, Regex.Matches(html, "img src=\\\\'/Style Library/default.png").Count);

            settings = Site.Places();
            settings["defaultImageURL"] = "";
            html = Site.Show(settings).Html;
            Assert.Contains("\\u003ctd\\u003e\\u003c/td\\u003e\\u003ctd\\u003e\\u003cstrong\\u003eLibrary", html);
        }

        /// <summary>
        /// A missing site fails with the exception that SPSiteCollection's URL indexer throws, and
        /// the host answers 500 with the exception's text.
        /// </summary>
        [Theory]
        [InlineData("nowhere", "Places", "FileNotFoundException")]
        [InlineData("offices", "Nothing", "ArgumentException")]
        public void SiteOrListThatDoesNotExistFailsThePage(string site, string list, string error)
        {
            Dictionary<string, string> settings = Site.Places();
            settings["the_site"] = site;
            settings["the_list"] = list;

            Reply reply = Site.Show(settings);

            Assert.Equal(500, reply.Status);
            Assert.Contains(error, reply.Html);
        }
    }
}
