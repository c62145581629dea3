Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports SharePointHost
Imports Xunit

''' <summary>
''' What the VB web part and its tool part do, each as a person uses them through the host.
''' </summary>
Public Class MapsWebPartTests
    ''' <summary>
    ''' Captures the second argument of each createMarker(point, "...") call in the page's script,
    ''' which is the marker title as written in the JavaScript string. The capture stops at the
    ''' first double quote.
    ''' </summary>
    Private Shared ReadOnly Marker As New Regex("createMarker\(point, ""([^""]*)""")

    ''' <summary>
    ''' Gives the captured titles in page order, so tests check both which markers are written and
    ''' their order. A page with no createMarker call gives an empty array.
    ''' </summary>
    Private Shared Function Markers(html As String) As String()
        Return Marker.Matches(html).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub SinglePointPageShowsTheStoredPoint()
        ' Site.Show stores these settings for the page and then fetches it. The ampersand in the
        ' title and the space in the image path let the test see how each is escaped.
        Dim html = Site.Show(New Dictionary(Of String, String) From {
            {"APIKey", "KEY9"}, {"Zoom", "11"}, {"MapType", "G_HYBRID_MAP"}, {"singleLat", "55.9533"}, {"singleLong", "-3.1883"},
            {"singleTitle", "Castle & Gate"}, {"singleImageURL", "/Style Library/castle.png"}}).Html

        Assert.Contains("<div ID=""map""></div><div ID=""side_bar""></div><div ID=""directions""></div>", html)
        ' The key is appended to the API script URL, whose ampersands are HTML-encoded as &amp;.
        Assert.Contains("src=""http://maps.google.com/maps?file=api&amp;v=2&amp;key=KEY9""", html)
        Assert.Contains("map.setMapType(G_HYBRID_MAP);", html)
        ' The centre is built from singleLat, singleLong and Zoom exactly as stored.
        Assert.Contains("map.setCenter(new GLatLng(55.9533,-3.1883),11);", html)
        Assert.Equal({"Castle \u0026amp; Gate"}, Markers(html))
        ' Inside the script string, the < and the single quotes of the marker's HTML are expected
        ' to be JavaScript-escaped, while the space in the path is left as it is.
        Assert.Contains("\u003cimg src=\'/Style Library/castle.png\'", html)
        Assert.Contains("setTimeout('myclick(0)','1000');", html)
    End Sub

    <Fact>
    Public Sub ListPageShowsEveryItemInTitleOrderAfterTheMapDivAndOpensTheCentre()
        ' Site.Places is the sample list, with item 3 (Library, which has no picture) as the
        ' centre.
        Dim html = Site.Show(Site.Places()).Html

        ' Compares the positions of the map div and the GMap2 constructor. The third argument is
        ' the message shown when the check fails.
        Assert.True(html.IndexOf("<div ID=""map"">") < html.IndexOf("new GMap2"), "the script runs before its map div exists")
        ' Markers are expected in title order.
        Assert.Equal({"Depot", "Harbour Office", "Library", "Town Hall"}, Markers(html))
        Assert.Contains("\u003cimg src=\'/Style Library/images/depot.jpg\' alt=\'Image representing Depot\'", html)
        ' Library has no picture, so the stored defaultImageURL takes its place.
        Assert.Contains("\u003cimg src=\'/Style Library/default.png\' alt=\'Image representing Library\'", html)
        Assert.Contains("One of our sites", html)
        ' The directions value is title@latitude,longitude with backslash-escaped quotes. Here the
        ' longitude reads -0.1270, while the setCenter call below expects -0.127.
        Assert.Contains("value=\""Library@51.5194,-0.1270\""", html)
        Assert.Contains("<input type=""hidden"" id=""daddr"" name=""daddr""", html)
        Assert.Contains("<input type=""hidden"" id=""saddr"" name=""saddr""", html)
        Assert.Contains("map.setCenter(new GLatLng(51.5194,-0.127),14);", html)
        ' MapCentre names item 3, Library, which is third in title order, so the zero-based call
        ' is myclick(2).
        Assert.Contains("setTimeout('myclick(2)','1000');", html)
    End Sub

    <Fact>
    Public Sub EditViewLoadsTheStoredSettingsAndTheStoredList()
        ' Adding "?edit=1" makes the host render the tool part with the page.
        Dim html = Site.Show(Site.Places(), "?edit=1").Html

        Assert.Contains("<h3 class=""ms-TPHeader"">Map Options</h3>", html)
        Assert.Equal(3, Regex.Matches(html, "ms-TPHeader").Count)
        ' Site.After finds the name of the first input or select after the label, and Site.Form
        ' gives the value that control would post, here the stored the_site.
        Assert.Equal("offices", Site.Form(html)(Site.After(html, ">Site<")))
        ' Site.Options lists the select's option values, with * marking the selected one. The
        ' field dropdowns come from the stored list's columns and preselect the stored field.
        Assert.Equal("Title*,Latitude,Longitude,Picture,Description", Site.Options(html, "Name of the Building"))
        Assert.Equal("Title,Latitude,Longitude*,Picture,Description", Site.Options(html, "'Longitude'?"))
        Assert.Equal("Title,Latitude,Longitude,Picture*,Description", Site.Options(html, "URL of the image?"))
        Assert.Equal("1,2,3*,4", Site.Options(html, "centre the map on"))
        ' Zoom runs from 17 down to 1, and the stored "14" is selected.
        Assert.Equal("17,16,15,14*,13,12,11,10,9,8,7,6,5,4,3,2,1", Site.Options(html, "Zoom Level"))
    End Sub

    <Fact>
    Public Sub BrowseOpensTheSitePickerThatFillsTheSiteAndListBoxes()
        Dim html = Site.Show(New Dictionary(Of String, String), "?edit=1").Html

        Assert.Contains("<script src=""/_layouts/PickerTreeDialog.js""", html)
        Assert.Contains("value=""Browse..."" onclick=""LaunchSitePicker();""", html)
        ' The picker script must name the same element ids that the Site and List Name boxes
        ' render with, so renaming either control has to keep them in step.
        Assert.Contains("var siteTextBox = document.getElementById('" & Site.After(html, ">Site<", "id") & "');", html)
        Assert.Contains("var siteListBox = document.getElementById('" & Site.After(html, "List Name", "id") & "');", html)
        Assert.Contains("siteTextBox.value = results[1]; siteListBox.value = results[2];", html)
        ' The picker script the page references must be served by the host.
        Assert.Equal(200, Site.Host.Get("/_layouts/PickerTreeDialog.js").Status)
    End Sub

    <Fact>
    Public Sub EachFindButtonWritesTheChosenUrlIntoItsBox()
        Dim html = Site.Show(New Dictionary(Of String, String), "?edit=1").Html

        For Each label In {"Find a default image", "Image URL"}
            Dim box = Site.After(html, label, "id")
            ' Each text box must be directly followed by a Find button whose onclick writes u into
            ' that same box. The onclick sits inside an attribute, so its single quotes are
            ' expected as &#39;.
            Assert.Matches("<input type=""text""[^>]*id=""" & box & """[^>]*/><input type=""button"" value=""Find"" onclick=""[^""]*getElementById\(&#39;" & box & "&#39;\)\.value = u;", html)
        Next
    End Sub

    <Fact>
    Public Sub TypingAListNameFillsTheDropdownsOnPostback()
        Dim html = Site.Show(New Dictionary(Of String, String), "?edit=1").Html
        ' With nothing stored, the field dropdowns start with no options.
        Assert.Equal("", Site.Options(html, "Name of the Building"))
        Dim form = Site.Form(html)
        form(Site.After(html, ">Site<")) = "offices"
        form(Site.After(html, "List Name")) = "Places"
        ' ASP.NET reads __EVENTTARGET to find the control that raised a postback, so this post
        ' counts as a change of the List Name box.
        form("__EVENTTARGET") = Site.After(html, "List Name")

        html = Site.Host.Post(Site.Page & "?edit=1", form).Html

        ' After the postback the list's columns are offered with none selected.
        Assert.Equal("Title,Latitude,Longitude,Picture,Description", Site.Options(html, "'Latitude'?"))
        Assert.Equal("1,2,3,4", Site.Options(html, "centre the map on"))
    End Sub

    <Fact>
    Public Sub RetypingOrClearingTheListNameRefillsOrEmptiesTheDropdowns()
        Dim html = Site.Show(Site.Places(), "?edit=1").Html
        Dim form = Site.Form(html)
        form("__EVENTTARGET") = Site.After(html, "List Name")

        ' The lower-case name is expected to find the same list, so the list lookup ignores case.
        form(Site.After(html, "List Name")) = "places"
        Dim retyped = Site.Host.Post(Site.Page & "?edit=1", form).Html
        Assert.Equal("Title,Latitude,Longitude,Picture,Description", Site.Options(retyped, "'Latitude'?"))
        Assert.Equal("1,2,3,4", Site.Options(retyped, "centre the map on"))

        ' Clearing the list name must still give a 200 reply, with the dropdowns emptied.
        form(Site.After(html, "List Name")) = ""
        Dim cleared = Site.Host.Post(Site.Page & "?edit=1", form)
        Assert.Equal(200, cleared.Status)
        Assert.Equal("", Site.Options(cleared.Html, "Name of the Building"))
    End Sub

    <Fact>
    Public Sub EditViewOpensWhenAStoredChoiceIsNoLongerThere()
        Dim settings = Site.Places()
        ' A centre beyond the four items leaves the centre dropdown with no selection instead of
        ' breaking the edit view.
        settings("MapCentre") = "99"
        Assert.Equal("1,2,3,4", Site.Options(Site.Show(settings, "?edit=1").Html, "centre the map on"))

        ' A stored field with no site or list must still open the edit view.
        Dim reply = Site.Show(New Dictionary(Of String, String) From {{"fieldTitle", "Title"}}, "?edit=1")
        Assert.Equal(200, reply.Status)
        Assert.Equal("", Site.Options(reply.Html, "Name of the Building"))
    End Sub

    <Fact>
    Public Sub ApplyStoresTheSettingsThatThePageThenShows()
        Dim html = Site.Show(Site.Places(), "?edit=1").Html
        Dim form = Site.Form(html)
        form(Site.After(html, "in a New Window")) = "NEWKEY"
        form(Site.After(html, "Zoom Level")) = "8"
        form(Site.After(html, "Map Type")) = "G_SATELLITE_MAP"
        form(Site.After(html, "centre the map on")) = "4"
        form(Site.After(html, "Find a default image")) = ""
        ' Posting ToolPane$Apply acts as pressing Apply. Its 200 reply keeps the tool part open,
        ' unlike OK's redirect.
        form("ToolPane$Apply") = "Apply"

        Assert.Equal(200, Site.Host.Post(Site.Page & "?edit=1", form).Status)
        ' Fetching without ?edit shows what was stored.
        html = Site.Host.Get(Site.Page).Html

        Assert.Contains("key=NEWKEY""", html)
        Assert.Contains("map.setMapType(G_SATELLITE_MAP);", html)
        Assert.Contains("map.setCenter(new GLatLng(51.4975,-0.1357),8);", html)
        ' Item 4 is expected to be first in title order, so the marker opened is myclick(0).
        Assert.Contains("setTimeout('myclick(0)','1000');", html)
        ' Once the default image is cleared, default.png appears nowhere on the page.
        Assert.DoesNotContain("default.png", html)
    End Sub

    <Fact>
    Public Sub OkStoresASinglePointWhoseTitleHoldsMarkup()
        Dim html = Site.Show(New Dictionary(Of String, String), "?edit=1").Html
        Dim form = Site.Form(html)
        form(Site.After(html, "Location's Title")) = "Smith <b>and</b> Sons"
        form(Site.After(html, "Location's 'Latitude'")) = "52.2"
        form(Site.After(html, "Location's 'Longitude'")) = "0.12"
        form("ToolPane$OK") = "OK"

        Dim reply = Site.Host.Post(Site.Page & "?edit=1", form)
        ' OK answers with a 302 that leads back to the page without the edit query.
        Assert.Equal(302, reply.Status)
        Assert.Equal(Site.Page, reply.Location)
        html = Site.Host.Get(Site.Page).Html

        Assert.Contains("map.setCenter(new GLatLng(52.2,0.12),", html)
        Assert.Equal({"Smith \u0026lt;b\u0026gt;and\u0026lt;/b\u0026gt; Sons"}, Markers(html))
    End Sub

    <Fact>
    Public Sub InChromiumTheMapIsDrawnTheSideBarFilledAndTheCentreOpen()
        Site.Host.Store(Site.Page, Site.Places())

        ' Site.Chromium serves the host on a free loopback port and routes maps.google.com to it.
        ' It returns the DOM after a 5000 ms virtual time budget, which covers the 1000 ms myclick
        ' timer.
        Dim dom = Site.Chromium(Site.Page)

        Assert.Contains("<div class=""gmap-state"">Map centred on (51.5194, -0.127) at zoom 14; controls: large map control, map type control</div>", dom)
        Assert.Contains("<div id=""side_bar""><a href=""javascript:myclick(0)"">Depot</a><br><a href=""javascript:myclick(1)"">Harbour Office</a><br><a href=""javascript:myclick(2)"">Library</a><br><a href=""javascript:myclick(3)"">Town Hall</a><br></div>", dom)
        ' An open info window on Library shows that the page's myclick(2) timer ran.
        Assert.Contains("<div class=""gmap-info open""><table width=""200px""><tbody><tr><td><img src=""/Style Library/default.png"" alt=""Image representing Library"">", dom)
    End Sub

    <Fact>
    Public Sub MapTypeZoomAndKeyReachThePageOnlyInTheirOwnForm()
        ' The settings are stored in display forms rather than the forms the page writes out.
        Dim html = Site.Show(New Dictionary(Of String, String) From {
            {"APIKey", """KEY9"""}, {"Zoom", "14 - Town Level"}, {"MapType", "Hybrid Map"}, {"singleLat", "55.9533"}, {"singleLong", "-3.1883"}}).Html

        ' The key is URL-encoded, so each double quote becomes %22.
        Assert.Contains("key=%22KEY9%22""></script>", html)
        Assert.Contains("map.setMapType();", html)
        ' A zoom that is not a bare number is written as nothing, which leaves an empty argument.
        Assert.Contains("map.setCenter(new GLatLng(55.9533,-3.1883),);", html)
        Assert.Contains("setTimeout('map.setCenter(new GLatLng(55.9533,-3.1883),)','750');", html)
    End Sub

    <Fact>
    Public Sub LatitudeThatIsNotANumberIsWrittenAsNaN()
        Dim html = Site.Show(New Dictionary(Of String, String) From {{"singleLat", "north"}, {"singleLong", "-3.1883"}, {"Zoom", "11"}}).Html

        ' A latitude that does not parse is written as NaN, and the longitude is unaffected.
        Assert.Contains("var point = new GLatLng(NaN,-3.1883);", html)
    End Sub

    <Fact>
    Public Sub PicturesFallBackToTheDefaultImageOrToNone()
        Dim settings = Site.Places()
        settings("fieldImage") = ""
        ' With no image field, all four items use the default image. The doubled backslash matches
        ' the JavaScript-escaped quote.
        Assert.Equal(4, Regex.Matches(Site.Show(settings).Html, "img src=\\'/Style Library/default.png").Count)

        settings = Site.Places()
        settings("defaultImageURL") = ""
        ' With no default image either, Library gets an empty cell before its bold title.
        Assert.Contains("\u003ctd\u003e\u003c/td\u003e\u003ctd\u003e\u003cstrong\u003eLibrary", Site.Show(settings).Html)
    End Sub

    <Fact>
    Public Sub ListPageDrawsItemsWithoutTheCentreItemOrATitle()
        Dim settings = Site.Places()
        settings("MapCentre") = "99"
        settings("fieldTitle") = "Picture"

        Dim html = Site.Show(settings).Html

        ' Titles are taken from the Picture column, so Library's empty picture becomes an empty
        ' title that sorts first.
        Assert.Equal({"", "/Style Library/images/depot.jpg", "/Style Library/images/harbour.jpg", "/Style Library/images/townhall.jpg"}, Markers(html))
        ' The title part before @ is empty, while Library's coordinates are still written.
        Assert.Contains("value=\""@51.5194,-0.1270\""", html)
        ' When MapCentre matches no item, no marker is opened.
        Assert.DoesNotContain("setTimeout('myclick(", html)
    End Sub
End Class
