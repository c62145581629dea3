Imports System.Web.UI
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebPartPages
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports Microsoft.SharePoint.WebControls
Imports System.Text

Namespace LANLETOR.Sharepoint.GoogleMaps
    ''' <summary>
    ''' The Guid attribute gives this web part class a fixed identity, so its value must stay the
    ''' same for pages that already host the part.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("3fe0a0bf-c5d6-4ad0-9eef-6f8fa092a808")> _
    Public Class MapsWebPart
        Inherits Microsoft.SharePoint.WebPartPages.WebPart

        Private Const default_Text As String = ""

        ''' <summary>
        ''' Each public field backs the property of the same name below. They start as empty strings
        ''' so that the String.IsNullOrEmpty checks treat an unset value as absent.
        ''' </summary>
        Public strThe_Site As String = ""
        Public strThe_List As String = ""
        Public strfieldLong As String = ""
        Public strfieldLat As String = ""
        Public strfieldTitle As String = ""
        Public strfieldImage As String = ""
        Public strdefaultImageURL As String = ""
        Public strAPIKey As String = ""
        Public strsingleLat As String = ""
        Public strsingleLong As String = ""
        Public strsingleTitle As String = ""
        Public strsingleImageURL As String = ""
        Public strMapCentre As String = ""
        Public strZoom As String = ""
        Public strMapType As String = ""
        ''' <summary>
        ''' The centre coordinates are filled only by getMapCentre, which MapScript calls before it
        ''' writes setCenter. Until then they are Nothing, and JsNumber turns Nothing into NaN.
        ''' </summary>
        Private strMapCentre_lat As String
        Private strMapCentre_long As String
        Private code As SPSecurity.CodeToRunElevated



        '   SITE Selection
        '****************************************************
        <Description("Site location where the list is."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("The_Site")> _
        Public Property the_site() As String
            Get
                ' The value is passed to OpenWeb on the context site collection, together with
                ' the_list. When either one is empty, isListUsed switches the part to single-point
                ' mode.
                Return strThe_Site
            End Get
            Set(ByVal Value As String)
                strThe_Site = Value
            End Set
        End Property

        '   LIST Selection
        '****************************************************
        <Description("Location of the List."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("The_List")> _
        Public Property the_list() As String
            Get
                ' The value indexes web.Lists by name, and every list read in this class
                ' (getMapCentre, MapScript and createDDL) uses it.
                Return strThe_List
            End Get
            Set(ByVal Value As String)
                strThe_List = Value
            End Set
        End Property


        '   LONG Field SELECTION
        '****************************************************
        <Description("Field holding the Long."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("fieldLong")> _
        Public Property fieldLong() As String
            Get
                ' This is the name of the item field holding longitude. The value must parse as an
                ' invariant-culture number, or JsNumber writes NaN into the script.
                Return strfieldLong
            End Get
            Set(ByVal Value As String)
                strfieldLong = Value
            End Set
        End Property

        '   LAT Field SELECTION
        '****************************************************
        <Description("Field holding the Lat."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("fieldLat")> _
        Public Property fieldLat() As String
            Get
                ' This is the name of the item field holding latitude. It is read for markers, for
                ' the dropdown option values and, through the MapCentre item, for the map centre.
                Return strfieldLat
            End Get
            Set(ByVal Value As String)
                strfieldLat = Value
            End Set
        End Property

        '   TITLE Field SELECTION
        '****************************************************
        <Description("Field holding the building title."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("fieldTitle")> _
        Public Property fieldTitle() As String
            Get
                ' The field name serves three purposes: it is the CAML OrderBy field, the marker
                ' name and the dropdown label. This keeps the sidebar and the dropdown in the same
                ' order.
                Return strfieldTitle
            End Get
            Set(ByVal Value As String)
                strfieldTitle = Value
            End Set
        End Property

        '   Image Field SELECTION
        '****************************************************
        <Description("Image field."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("fieldImage")> _
        Public Property fieldImage() As String
            Get
                ' When this is empty, the item image is never read and every marker gets
                ' defaultImageURL, or no image if that is empty too.
                Return strfieldImage
            End Get
            Set(ByVal Value As String)
                strfieldImage = Value
            End Set
        End Property

        '   defaultImageURL
        '****************************************************
        <Description("Default Image Location."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("defaultImageURL")> _
        Public Property defaultImageURL() As String
            Get
                ' This fallback image is used when fieldImage is empty or the item has no value in
                ' that field.
                Return strdefaultImageURL
            End Get
            Set(ByVal Value As String)
                strdefaultImageURL = Value
            End Set
        End Property

        '   APIKey for GM
        '****************************************************
        <Description("Google Maps API Key."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("APIKey")> _
        Public Property APIKey() As String
            Get
                ' The key is URL-encoded into the API script's src, so an ampersand or quote in it
                ' cannot end the query string or the attribute.
                Return strAPIKey
            End Get
            Set(ByVal Value As String)
                strAPIKey = Value
            End Set
        End Property

        '   Single Locations
        '****************************************************
        <Description("Lat for a single point"), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("singleLat")> _
        Public Property singleLat() As String
            Get
                ' In single-point mode this is both the marker latitude and the map centre
                ' latitude.
                Return strsingleLat
            End Get
            Set(ByVal Value As String)
                strsingleLat = Value
            End Set
        End Property

        ''' <summary>
        ''' In single-point mode this is both the marker longitude and the map centre longitude.
        ''' </summary>
        <Description("Long for a single point."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("singleLong")> _
        Public Property singleLong() As String
            Get
                Return strsingleLong
            End Get
            Set(ByVal Value As String)
                strsingleLong = Value
            End Set
        End Property

        ''' <summary>
        ''' The title is HTML-encoded before use as the marker name, the image alt text and the info
        ''' window heading.
        ''' </summary>
        <Description("Single Point title."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("singleTitle")> _
        Public Property singleTitle() As String
            Get
                Return strsingleTitle
            End Get
            Set(ByVal Value As String)
                strsingleTitle = Value
            End Set
        End Property

        ''' <summary>
        ''' When this is empty, the single marker's info window shows only the title.
        ''' </summary>
        <Description("Location of the image for a single point."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("singleImageURL")> _
        Public Property singleImageURL() As String
            Get
                Return strsingleImageURL
            End Get
            Set(ByVal Value As String)
                strsingleImageURL = Value
            End Set
        End Property


        '   Centre Point
        '****************************************************
        <Description("If a list is used, this has the centre point in it."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("MapCentre")> _
        Public Property MapCentre() As String
            Get
                ' In list mode this holds an item ID. The CAML query uses it to find the centre,
                ' and the loop compares it as a string with item.ID.ToString. For example, "7"
                ' selects item 7 and opens its info window.
                Return strMapCentre
            End Get
            Set(ByVal Value As String)
                strMapCentre = Value
            End Set
        End Property

        <Description("Holds the Zoom level."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("Zoom")> _
        Public Property Zoom() As String
            Get
                ' The zoom only reaches the script through JsToken. "13" is kept, but "13.5"
                ' becomes empty because '.' is not a word character.
                Return strZoom
            End Get
            Set(ByVal Value As String)
                strZoom = Value
            End Set
        End Property
        <Description("Holds the type of map, hybrid, normal or satellite."), Bindable(True), Category("Text"), DefaultValue(""), Browsable(False), WebPartStorageAttribute(Storage.Shared), FriendlyNameAttribute("MapType")> _
        Public Property MapType() As String
            Get
                ' The value must be a bare identifier naming a script-side map type constant.
                ' Anything else is dropped by JsToken, leaving setMapType().
                Return strMapType
            End Get
            Set(ByVal Value As String)
                strMapType = Value
            End Set
        End Property

        ' JAVASCRIPT for Google Maps


        '   Code to set up preliminary scripts
        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            ' The script is built and registered here, before rendering, so that the page includes
            ' it among its startup scripts.
            MapScript()
            ' Call to the MapScript sub-routine, found below.
            MyBase.OnPreRender(e)

        End Sub

        ''' <summary>
        ''' The method sets strMapCentre_lat and strMapCentre_long, either from the list item whose
        ''' ID equals MapCentre or from singleLat and singleLong.
        ''' </summary>
        Protected Sub getMapCentre()
            Dim list As SPList
            Dim collection As SPListItemCollection
            Dim query As SPQuery


            If (isListUsed()) Then

                ' The Using block disposes only the SPWeb opened here. The context site collection
                ' it comes from is left to SharePoint.
                Using web As SPWeb = SPControl.GetContextSite(Me.Context).OpenWeb(the_site)
                    list = web.Lists(the_list)
                    query = New SPQuery
                    ' Escape keeps characters such as < or & in MapCentre from breaking the CAML
                    ' XML. A value that is not a valid ID simply matches nothing.
                    Dim strwhere As String = "<Where><Eq><FieldRef Name=""ID"" /><Value Type=""Counter"">" & System.Security.SecurityElement.Escape(MapCentre) & "</Value></Eq></Where>"
                    query.Query = strwhere
                    collection = list.GetItems(query)

                    ' With no match, the centre fields keep their previous values. On a first call
                    ' that is Nothing, which JsNumber writes as NaN.
                    If collection.Count > 0 Then
                        ' CStr of a missing field value gives Nothing, which again ends up as NaN
                        ' in the script.
                        Me.strMapCentre_lat = CStr(collection(0)(fieldLat))
                        Me.strMapCentre_long = CStr(collection(0)(fieldLong))
                    End If
                End Using
            Else
                Me.strMapCentre_lat = singleLat
                Me.strMapCentre_long = singleLong
            End If
        End Sub
        '   Code to create the Google Maps JS
        Private Sub MapScript()
            ' The method builds one startup script in order. It loads the API, declares the shared
            ' arrays and helper functions, builds the map, centres it, adds markers, fills the
            ' sidebar and then schedules three timers. The helpers must precede their first use in
            ' the script.
            Dim strResult As StringBuilder = New StringBuilder
            ' The ampersands are written as &amp; because they sit inside an HTML attribute value.
            strResult.Append("<script type=""text/javascript"" language=""javascript"" src=""http://maps.google.com/maps?file=api&amp;v=2&amp;key=" & System.Web.HttpUtility.UrlEncode(APIKey) & """>" & "</script>" & Environment.NewLine & Environment.NewLine)
            strResult.Append("<script language=""javascript"" type=""text/javascript"">" & Environment.NewLine & Environment.NewLine)
            ' The CDATA markers are prefixed with // so script engines read them as comments,
            ' while XHTML parsers treat the body as text.
            strResult.Append("//<![CDATA[" & Environment.NewLine & Environment.NewLine)


            ' Everything that follows, including the map itself, sits inside this test. A browser
            ' the API rejects therefore gets no map and no helper functions.
            strResult.Append("if (GBrowserIsCompatible()) {" & Environment.NewLine)
            ' These client-side arrays are shared and indexed by i. Each createMarker call fills
            ' slot i and then increments it, so a marker's index is the order in which it was
            ' created.
            strResult.Append("var side_bar_html = """";" & Environment.NewLine)
            strResult.Append("var gmarkers = [];" & Environment.NewLine)
            strResult.Append("var htmls = [];" & Environment.NewLine)
            strResult.Append("var to_htmls = [];" & Environment.NewLine)
            strResult.Append("var from_htmls = [];" & Environment.NewLine)
            strResult.Append("var i=0;" & Environment.NewLine)

            ' createMarker builds three info-window bodies per marker. The first is the base html
            ' with To/From links. to_htmls asks for a start address, and from_htmls asks for a
            ' destination.
            strResult.Append("function createMarker(point,name,html) {" & Environment.NewLine)
            strResult.Append("var marker = new GMarker(point);" & Environment.NewLine)

            ' The generated JavaScript literal is single-quoted, so any server text spliced into
            ' it, such as the dropdown, goes through JsString, which escapes quotes.
            strResult.Append("to_htmls[i] = html + '<br/> Directions: ")
            strResult.Append("<strong>To Here</strong> - <A href=""javascript:fromhere(' + i + ')"">From Here</a><br/>")
            strResult.Append(" Address: <br/>")
            If (isListUsed()) Then
                strResult.Append("One of our sites<br/>")
                ' In list mode, createDDL reads the list again on each call. One render therefore
                ' queries the list three times, plus the centre lookup.
                strResult.Append(JsString(createDDL()))
                strResult.Append(" OR </br>")
            End If
            strResult.Append("Enter an address: <br/>")

            strResult.Append("<input type=""text"" size=""20"" maxlength=""40"" id=""saddr"" name=""saddr"" value="""" />")
            strResult.Append("<input value=""Get Directions"" type=""Button"" onclick=""javascript:getDirections();"" />")
            ' The hidden field carries the marker itself as "name@lat,lng", the same form as the
            ' dropdown option values. getDirections can then hand either one to gdir.load
            ' unchanged.
            strResult.Append("<input type=""hidden"" id=""daddr"" name=""daddr"" value=""' + name+ ""@"" + point.lat() + ',' + point.lng() + '"" />';" & Environment.NewLine)

            strResult.Append("from_htmls[i] = html + '<br/> Directions: ")
            strResult.Append("<A href=""javascript:tohere(' + i + ')"">To Here</a> - <strong>From Here</strong><br/>")
            strResult.Append(" Address: <br/>")
            If (isListUsed()) Then
                strResult.Append("One of our sites<br/>")
                strResult.Append(JsString(createDDL()))
                strResult.Append(" OR </br>")
            End If
            strResult.Append("Enter an address: <br/>")
            strResult.Append("<input type=""text"" size=""20"" maxlength=""40"" id=""daddr"" name=""daddr"" value="""" />")
            strResult.Append("<input value=""Get Directions"" type=""Button"" onclick=""javascript:getDirections();""/>")
            strResult.Append("<input type=""hidden"" id=""saddr"" name=""saddr"" value=""' + name + ""@"" + point.lat() + ',' + point.lng() + '"" />';" & Environment.NewLine)
            ' The To/From link line is appended only after both direction variants are built, so
            ' those variants do not repeat it.
            strResult.Append("html = html + '<br />Directions: <a href=""javascript:tohere(' + i + ')"">To Here</a> - <a href=""javascript:fromhere(' + i + ')"">From Here</a>';" & Environment.NewLine & Environment.NewLine)


            ' The click handler shows the extended html. myclick reuses this handler by triggering
            ' the click event.
            strResult.Append("GEvent.addListener(marker, ""click"", function() {" & Environment.NewLine)
            strResult.Append("marker.openInfoWindowHtml(html);" & Environment.NewLine)
            strResult.Append("});" & Environment.NewLine)

            strResult.Append("gmarkers[i] = marker;" & Environment.NewLine)
            strResult.Append("htmls[i] = html;" & Environment.NewLine)
            ' The current value of i is baked into the link text, so each sidebar entry keeps
            ' pointing at its own marker after i moves on.
            strResult.Append("side_bar_html += '<a href=""javascript:myclick(' + i + ')"">' + name + '</a><br>';")
            strResult.Append("i++;" & Environment.NewLine)
            strResult.Append("return marker;}" & Environment.NewLine & Environment.NewLine)
            strResult.Append("function myclick(i){GEvent.trigger(gmarkers[i],""click"");}" & Environment.NewLine)
            strResult.Append("function tohere(i){gmarkers[i].openInfoWindowHtml(to_htmls[i]);}" & Environment.NewLine)
            strResult.Append("function fromhere(i){gmarkers[i].openInfoWindowHtml(from_htmls[i]);}" & Environment.NewLine & Environment.NewLine)
            ' getDirections reads saddr and daddr by id, from whichever direction form is open in
            ' the info window.
            strResult.Append("function getDirections() {" & Environment.NewLine)
            strResult.Append("var saddr = document.getElementById(""saddr"").value;" & Environment.NewLine)
            strResult.Append("var daddr = document.getElementById(""daddr"").value;" & Environment.NewLine)
            ' In list mode the route is chosen as follows. An empty dropdown uses the
            ' start/destination pair. A chosen site with an empty daddr becomes the destination.
            ' Otherwise the chosen site is the start. For example, in the From Here window with no
            ' destination typed and a site picked, the route runs from the marker to that site.
            If (isListUsed()) Then

                strResult.Append("var ddlSites = document.getElementById(""ddlSites"").value;" & Environment.NewLine)
                strResult.Append("if (ddlSites=="""") {" & Environment.NewLine)
                strResult.Append("gdir.load('from: ' + saddr + ' to: ' + daddr);" & Environment.NewLine)
                strResult.Append("}else if (daddr==""""){ " & Environment.NewLine)
                strResult.Append("gdir.load('from: ' + saddr + ' to: ' + ddlSites);" & Environment.NewLine)
                strResult.Append("}else { " & Environment.NewLine)
                strResult.Append("gdir.load('from: ' + ddlSites + ' to: ' + daddr);" & Environment.NewLine)
                strResult.Append("}" & Environment.NewLine)
            Else

                strResult.Append("gdir.load('from: ' + saddr + ' to: ' + daddr);" & Environment.NewLine)

            End If
            strResult.Append("}" & Environment.NewLine)


            Dim strtimeout, strImageAlt As String
            Dim Count As Integer
            strtimeout = ""
            Count = 0
            strImageAlt = ""
            ' getMapCentre must run here, before the setCenter lines below read the centre fields.
            getMapCentre()

            strResult.Append("var map = new GMap2(document.getElementById(""map""));" & Environment.NewLine)
            strResult.Append("map.addControl(new GLargeMapControl());" & Environment.NewLine)
            strResult.Append("map.addControl(new GMapTypeControl());" & Environment.NewLine)
            ' JsToken keeps only word characters, so the map type cannot break out of the call's
            ' parentheses.
            strResult.Append("map.setMapType(" & JsToken(MapType) & ");" & Environment.NewLine)


            ' JsNumber writes the coordinates in invariant round-trip form, for example 51.5 and
            ' -0.12.
            strResult.Append("map.setCenter(new GLatLng(" & JsNumber(strMapCentre_lat) & "," & JsNumber(strMapCentre_long) & ")," & JsToken(Zoom) & ");" & Environment.NewLine)

            'ADD IN THE PLOT POINTS AND THE DIRECTIONS
            strResult.Append("var gdir=new GDirections(map, document.getElementById(""directions""));" & Environment.NewLine & Environment.NewLine)

            ' List mode adds one marker per list item. Otherwise a single marker is added from the
            ' single* properties.
            If isListUsed() Then

                Dim list As SPList
                Dim item As SPListItem
                Dim collection As SPListItemCollection
                Dim query As SPQuery
                Dim strorderby As String

                Using web As SPWeb = SPControl.GetContextSite(Me.Context).OpenWeb(the_site)
                    list = web.Lists(the_list)
                    query = New SPQuery

                    ' The ordering matches createDDL's query, so the sidebar, the dropdown and the
                    ' marker indexes share one order.
                    strorderby = "<OrderBy><FieldRef Name=""" & System.Security.SecurityElement.Escape(fieldTitle) & """ /></OrderBy>"
                    query.Query = strorderby

                    collection = list.GetItems(query)

                    ' Every item produces exactly one createMarker call, so the server-side Count
                    ' stays equal to the client-side i for that marker.
                    For Each item In collection

                        ' The title is HTML-encoded once and reused in the alt text, the marker
                        ' name and the table. JsString is applied later for the JavaScript
                        ' literal.
                        Dim strTitle As String = HtmlText(CStr(item(fieldTitle)))

                        ' The image is chosen in order: no image field configured uses the
                        ' default, an empty item value uses the default, and otherwise the item's
                        ' own value is used. An empty default means no img tag.
                        If String.IsNullOrEmpty(fieldImage) Then
                            If String.IsNullOrEmpty(defaultImageURL) Then
                                strImageAlt = ""
                            Else
                                strImageAlt = "<img src='" & HtmlText(defaultImageURL) & "' alt='Image representing " & strTitle & "' />"
                            End If
                        ElseIf item(fieldImage) Is Nothing Then
                            If String.IsNullOrEmpty(defaultImageURL) Then
                                strImageAlt = ""
                            Else
                                strImageAlt = "<img src='" & HtmlText(defaultImageURL) & "' alt='Image representing " & strTitle & "' />"
                            End If
                        Else
                            strImageAlt = "<img src='" & HtmlText(item(fieldImage).ToString) & "' alt='Image representing " & strTitle & "' />"
                        End If
                        ' A lat or long value that does not parse becomes NaN rather than bare
                        ' text in the script.
                        strResult.Append("var point = new GLatLng(" & JsNumber(CStr(item(fieldLat))) & "," & JsNumber(CStr(item(fieldLong))) & ");" & Environment.NewLine)

                        strResult.Append("var marker = createMarker(point, """ & JsString(strTitle) & """,""" & JsString("<table width='200px'><tr><td>" & strImageAlt & "</td><td><strong>" & strTitle & "</td></tr></table>") & """);" & Environment.NewLine)
                        strResult.Append("map.addOverlay(marker);" & Environment.NewLine & Environment.NewLine)

                        ' Because item IDs are unique, at most one item sets the timeout. For
                        ' example, if the centre item is the third one created, the call is
                        ' myclick(2). With no match, strtimeout stays empty and no window opens.
                        If item.ID.ToString = MapCentre Then
                            strtimeout = "setTimeout('myclick(" & Count & ")','1000');"
                        End If
                        Count = Count + 1
                    Next
                End Using
            Else

                ' Single-point mode offers no default-image fallback. Only singleImageURL is used.
                If String.IsNullOrEmpty(singleImageURL) Then
                    strImageAlt = ""
                Else
                    strImageAlt = "<img src='" & HtmlText(singleImageURL) & "' alt='Image representing " & HtmlText(singleTitle) & "' />"
                End If
                strResult.Append("var point = new GLatLng(" & JsNumber(singleLat) & "," & JsNumber(singleLong) & ");" & Environment.NewLine)
                strResult.Append("var marker = createMarker(point, """ & JsString(HtmlText(singleTitle)) & """,""" & JsString("<table width='200px'><tr><td>" & strImageAlt & "</td><td><strong>" & HtmlText(singleTitle) & "</td></tr></table>") & """);" & Environment.NewLine)
                strResult.Append("map.addOverlay(marker);" & Environment.NewLine & Environment.NewLine)
                ' The single marker is always index 0, so its info window opens after one second.
                strtimeout = "setTimeout('myclick(0)','1000');"

            End If
            ' The sidebar is filled only after all markers have appended their links to
            ' side_bar_html.
            strResult.Append("document.getElementById(""side_bar"").innerHTML = side_bar_html;" & Environment.NewLine)
            ' The three timers fire in order: resize at 500 ms, recentre at 750 ms and the info
            ' window at 1000 ms. The recentre therefore follows the size check, and the window
            ' opens last. JsNumber and JsToken output contain no quotes, so it is safe inside this
            ' single-quoted timer string.
            strResult.Append("setTimeout('map.setCenter(new GLatLng(" & JsNumber(strMapCentre_lat) & "," & JsNumber(strMapCentre_long) & ")," & JsToken(Zoom) & ")','750');" & Environment.NewLine)
            strResult.Append("setTimeout('map.checkResize()','500');" & Environment.NewLine)

            strResult.Append(strtimeout & Environment.NewLine & Environment.NewLine)

            strResult.Append("}" & Environment.NewLine & "//]]>" & Environment.NewLine)
            strResult.Append("</script>" & Environment.NewLine)
            ' The script is registered under a fixed type and key, so a page emits only the first
            ' script registered with that key.
            Page.ClientScript.RegisterStartupScript(GetType(Page), "MapScript", strResult.ToString)


        End Sub

        ''' <summary>
        ''' The method returns a select element listing every list item in title order. Each option
        ''' value is "title@lat,lng", and a leading empty "Pick one" option lets getDirections treat
        ''' the dropdown as unset.
        ''' </summary>
        Public Function createDDL() As String
            Dim list As SPList
            Dim item As SPListItem
            Dim collection As SPListItemCollection
            Dim query As SPQuery
            Dim strorderby As String
            Dim strddlResult As New StringBuilder

            Using web As SPWeb = SPControl.GetContextSite(Me.Context).OpenWeb(the_site)
                list = web.Lists(the_list)
                query = New SPQuery

                strorderby = "<OrderBy><FieldRef Name=""" & System.Security.SecurityElement.Escape(fieldTitle) & """ /></OrderBy>"
                query.Query = strorderby

                collection = list.GetItems(query)
                strddlResult.Append("<select id=""ddlSites"" name=""ddlSites"">")
                strddlResult.Append("<option value="""">Pick one</option>")
                For Each item In collection

                    ' Every part is HTML-encoded, and fields that return Nothing become empty
                    ' strings. The caller then wraps the whole markup with JsString for the
                    ' JavaScript literal.
                    strddlResult.Append("<option value=""" & HtmlText(CStr(item(fieldTitle))) & "@" & HtmlText(CStr(item(fieldLat))) & "," & HtmlText(CStr(item(fieldLong))) & """>" & HtmlText(CStr(item(fieldTitle))) & "</option>")

                Next
            End Using
            strddlResult.Append("</select>")
            Return strddlResult.ToString
        End Function

        ''' <summary>
        ''' List mode needs both a site and a list name. If either is empty, every caller falls back
        ''' to the single-point properties.
        ''' </summary>
        Public Function isListUsed() As Boolean
            If String.IsNullOrEmpty(the_list) Or String.IsNullOrEmpty(the_site) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The function HTML-encodes text and also turns apostrophes into &amp;#39;, because the
        ''' generated attributes use single quotes. For example, "O'Neil" becomes "O&amp;#39;Neil".
        ''' Nothing becomes an empty string.
        ''' </summary>
        Private Shared Function HtmlText(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return System.Web.HttpUtility.HtmlEncode(value).Replace("'", "&#39;")
        End Function

        Private Shared Function JsString(ByVal value As String) As String
            Dim sb As New StringBuilder
            If value Is Nothing Then Return ""
            For Each c As Char In value
                Select Case c
                    Case "\"c
                        sb.Append("\\")
                    Case """"c
                        sb.Append("\""")
                    Case "'"c
                        sb.Append("\'")
                    ' U+2028 and U+2029 count as line terminators inside JavaScript string
                    ' literals, so they are escaped like the control characters.
                    Case "<"c, ">"c, "&"c, ChrW(&H2028), ChrW(&H2029)
                        sb.Append("\u").Append(AscW(c).ToString("x4"))
                    Case Else
                        If AscW(c) < 32 Then
                            sb.Append("\u").Append(AscW(c).ToString("x4"))
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.ToString
        End Function

        ' A map type constant or a zoom level reaches the script only as letters, digits and underscores.
        Private Shared Function JsToken(ByVal value As String) As String
            ' The pattern also accepts the empty string, and \w includes Unicode letters, digits
            ' and underscore. For example, "G_HYBRID_MAP" passes and "13.5" returns "".
            If value IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(value, "\A\w*\z") Then Return value
            Return ""
        End Function

        Private Shared Function JsNumber(ByVal value As String) As String
            Dim number As Double
            ' Parsing uses the invariant culture, so "51.5" is read the same on any server
            ' culture, while "51,5" fails and Nothing fails.
            If Double.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
                ' The "R" format round-trips the parsed value, so the script sees the same double
                ' the server parsed.
                Return number.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            End If
            ' NaN is a valid JavaScript token, so an unparseable coordinate still leaves the
            ' generated script syntactically complete.
            Return "NaN"
        End Function

        '   Code to create the <DIV>

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)


            ' The three empty divs carry the ids the script looks up: map, side_bar and
            ' directions. Renaming any of them here requires the same change in MapScript.
            writer.WriteBeginTag("div")
            writer.WriteAttribute("ID", "map")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
            writer.WriteBeginTag("div")
            writer.WriteAttribute("ID", "side_bar")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
            writer.WriteBeginTag("div")
            writer.WriteAttribute("ID", "directions")
            writer.Write(HtmlTextWriter.TagRightChar)
            writer.WriteEndTag("div")
            ' The base render comes after the divs, so the map containers precede any base output.
            MyBase.Render(writer)
        End Sub


        '   code to allow the display of definable properties
        Public Overrides Function GetToolParts() As Microsoft.SharePoint.WebPartPages.ToolPart()
            ' In VB the bound 2 gives three slots. Their order sets the tool pane order: the
            ' standard part, then MapsToolPart, then the custom property part.
            Dim toolparts(2) As ToolPart
            Dim customtoolpart As CustomPropertyToolPart
            Dim wptp As WebPartToolPart = New WebPartToolPart()
            customtoolpart = New CustomPropertyToolPart()
            toolparts(0) = wptp
            toolparts(1) = New MapsToolPart()
            toolparts(2) = customtoolpart

            Return toolparts
        End Function

        Protected Overrides Sub CreateChildControls()
            ' No child controls are added. All visible output comes from Render and the startup
            ' script.
            MyBase.CreateChildControls()
        End Sub


    End Class


End Namespace
