' Provides the editor pane for MapsWebPart, where a user sets the map key, zoom, map type, a data
' list and its fields, a centre point and a single fixed location. CreateChildControls builds
' every input and preloads it from the selected MapsWebPart's properties. RenderToolPart lays the
' inputs out as stacked heading and body sections, and ApplyChanges copies them back onto the
' part. The list's site and name can be typed or filled by a client-side picker that the Browse
' button launches. Because both boxes post back on change, a new list name makes txtList_Changed
' reload the field and item dropdowns through fieldList and valueList, which leave a dropdown
' empty when the site or list cannot be found.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Publishing.WebControls

Imports VSeWSS.LANLETOR.Sharepoint.GoogleMaps

Public Class MapsToolPart
    Inherits ToolPart

#Region " Web Form Designer Generated Code "
    ''' <summary>
    ''' WithEvents lets these boxes' events be bound with Handles; txtList.TextChanged is bound to
    ''' txtList_Changed below.
    ''' </summary>
    Private WithEvents txtListLocation As New TextBox
    Private WithEvents txtList As New TextBox
    ''' <summary>
    ''' The asset picker has its own text box hidden and writes the chosen URL into txtImage, which
    ''' is the value ApplyChanges saves.
    ''' </summary>
    Private cmsImage As New AssetUrlSelector
    Private txtImage As New TextBox
    Private txtKey As New TextBox
    Private btnBrowse As New Button

    ''' <summary>
    ''' These hold the field titles of the chosen list and decide which field supplies each marker's
    ''' name, longitude, latitude and image.
    ''' </summary>
    Private ddlTitle As New DropDownList
    Private ddlLong As New DropDownList
    Private ddlLat As New DropDownList
    Private ddlPicture As New DropDownList

    ''' <summary>
    ''' ddlValues holds one entry per list item, with the item ID as its value; ddlZoom and
    ''' ddlMapType get fixed items in CreateChildControls.
    ''' </summary>
    Private ddlValues As New DropDownList
    Private ddlZoom As New DropDownList
    Private ddlMapType As New DropDownList
    ''' <summary>
    ''' Link rendered under the API key heading.
    ''' </summary>
    Private l As New HyperLink

    ''' <summary>
    ''' These inputs describe the one fixed location and map to the part's single* properties.
    ''' </summary>
    Private txtTitle As New TextBox
    Private txtLong As New TextBox
    Private txtLat As New TextBox
    Private txtSingleImage As New TextBox
    Private cmsSingleImage As New AssetUrlSelector

#End Region

    ''' <summary>
    ''' Title is the caption of this section in the tool pane.
    ''' </summary>
    Public Sub New()
        Me.Title = "Map Options"
    End Sub

    ''' <summary>
    ''' Writes every input back onto the part being edited; the tool pane calls this when the user
    ''' applies or saves. DirectCast throws InvalidCastException if the selected part is not a
    ''' MapsWebPart. A DropDownList with items but no explicit selection reports its first item as
    ''' SelectedValue, so an untouched zoom list stores "17"; an empty dropdown, such as a field
    ''' list when no list was found, stores an empty string.
    ''' </summary>
    Public Overrides Sub ApplyChanges()

        Dim selectedWebPart As MapsWebPart = DirectCast(ParentToolPane.SelectedWebPart, MapsWebPart)

        selectedWebPart.the_site = txtListLocation.Text
        selectedWebPart.the_list = txtList.Text
        selectedWebPart.fieldTitle = ddlTitle.SelectedValue
        selectedWebPart.fieldLong = ddlLong.SelectedValue
        selectedWebPart.fieldLat = ddlLat.SelectedValue
        selectedWebPart.defaultImageURL = txtImage.Text
        ' The field settings hold field display titles, because fieldList uses each field's Title
        ' as the item value.
        selectedWebPart.fieldImage = ddlPicture.SelectedValue

        selectedWebPart.singleTitle = txtTitle.Text
        selectedWebPart.singleLong = txtLong.Text
        selectedWebPart.singleLat = txtLat.Text
        selectedWebPart.singleImageURL = txtSingleImage.Text

        selectedWebPart.APIKey = txtKey.Text
        ' MapCentre receives a list item ID as text, for example "7", not the item's title.
        selectedWebPart.MapCentre = ddlValues.SelectedValue
        ' Zoom is the level number as text, for example "14" when "14 - Town Level" is chosen.
        selectedWebPart.Zoom = ddlZoom.SelectedValue
        selectedWebPart.MapType = ddlMapType.SelectedValue
    End Sub

    Public Overrides Sub SyncChanges()

    End Sub

    Public Overrides Sub CancelChanges()

    End Sub


    ''' <summary>
    ''' The picker library is registered first because the inline script calls
    ''' LaunchPickerTreeDialog, which that library provides. Script registration has to happen
    ''' before rendering, so it is done here rather than in RenderToolPart.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)

        Microsoft.SharePoint.WebControls.ScriptLink.Register(Page, "PickerTreeDialog.js", True)
        AddSitePickerControlClientScript()
        MyBase.OnPreRender(e)

    End Sub

    ''' <summary>
    ''' Builds a LaunchSitePicker function that opens the site and list picker and copies the chosen
    ''' site and list into txtListLocation and txtList. The Browse button's onClick calls it.
    ''' </summary>
    Private Sub AddSitePickerControlClientScript()

        Dim sScriptBlock As String = "<script language=""javascript"">"
        sScriptBlock &= "var lastSelectedSiteSmtPickerId = null; "
        sScriptBlock &= "function LaunchSitePicker() "
        sScriptBlock &= "{ "
        sScriptBlock &= "if (!document.getElementById) return; "
        sScriptBlock &= "var siteTextBox = document.getElementById('"
        ' The server-side ClientID is encoded so it can sit inside the single-quoted script
        ' string.
        sScriptBlock &= SPHttpUtility.EcmaScriptStringLiteralEncode(txtListLocation.ClientID)
        sScriptBlock &= "'); "
        sScriptBlock &= "var siteListBox = document.getElementById('"
        sScriptBlock &= SPHttpUtility.EcmaScriptStringLiteralEncode(txtList.ClientID)
        sScriptBlock &= "'); "
        sScriptBlock &= "if (siteTextBox == null) return; "
        sScriptBlock &= "var serverUrl = '/'; "
        sScriptBlock &= "var callback=''; "
        sScriptBlock &= "var callback = function(results) "
        sScriptBlock &= "{ "
        sScriptBlock &= "if (results == null) return; "
        ' The first result is kept in a page-level variable, so the next launch reopens the picker
        ' at the last selection.
        sScriptBlock &= "lastSelectedSiteSmtPickerId = results[0]; "
        sScriptBlock &= "siteTextBox.value = ''; "
        sScriptBlock &= "siteListBox.value = '';"
        ' The second and third results fill the site and list boxes, which ApplyChanges later
        ' reads.
        sScriptBlock &= "siteTextBox.value = results[1]; "
        sScriptBlock &= "siteListBox.value = results[2];"
        sScriptBlock &= "}; "
        sScriptBlock &= "LaunchPickerTreeDialog("
        sScriptBlock &= "'CbqPickerSelectSiteTitle',"
        sScriptBlock &= "'CbqPickerSelectSiteText', "
        sScriptBlock &= "'websLists','', "
        sScriptBlock &= "serverUrl, lastSelectedSiteSmtPickerId,"
        sScriptBlock &= "'','','/_layouts/images/smt_icon.gif','', "
        sScriptBlock &= "callback); "
        sScriptBlock &= "}"
        sScriptBlock &= "</script>"

        ' The block is keyed by the Page type and the key string, so a second registration with
        ' the same pair in the same request is ignored and only one copy is written.
        Page.ClientScript.RegisterClientScriptBlock(GetType(System.Web.UI.Page), "LanchSitePicker", sScriptBlock)

    End Sub

    ''' <summary>
    ''' Writes each setting as a heading div, a body div holding its control, and a dotted
    ''' separator. The render order here sets the layout, whatever the order in which
    ''' CreateChildControls added the controls.
    ''' </summary>
    Protected Overrides Sub RenderToolPart(ByVal output As System.Web.UI.HtmlTextWriter)

        ' Makes sure CreateChildControls has run, so every control exists and is preloaded before
        ' it is rendered.
        Me.EnsureChildControls()

        ' WriteBeginTag writes only the opening "<div"; the attribute follows, and TagRightChar
        ' closes the tag.
        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Google Maps API Key")
        output.WriteBreak()
        l.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtKey.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Zoom Level")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlZoom.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Map Type")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlMapType.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        ' Starts the group of settings that read markers from a list.
        output.WriteBeginTag("div")
        output.WriteAttribute("class", "ms-TPTitle")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Using a List")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Select the list where your building information is stored")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ' Clicking the button runs the client-side LaunchSitePicker.
        btnBrowse.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Site")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtListLocation.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")


        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("List Name")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtList.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionTitle")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Picking fields from the list")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Which field holds the Name of the Building?")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlTitle.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Which field holds the 'Longitude'?")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlLong.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Which field holds the 'Latitude'?")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlLat.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionTitle")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Images")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Which field holds the URL of the image?")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlPicture.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Find a default image to be used if there is no image field or it is blank")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtImage.RenderControl(output)
        ' The text box is followed directly by its picker button, so the chosen URL appears in the
        ' box beside it.
        cmsImage.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionTitle")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Map Centre")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Pick a value from your list to centre the map on")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        ddlValues.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        ' Starts the group for the one fixed location, filled from typed values rather than from a
        ' list.
        output.WriteBeginTag("div")
        output.WriteAttribute("class", "ms-TPTitle")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Single Point")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Location's 'Longitude'")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtLong.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Location's 'Latitude'")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtLat.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Location's Title")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtTitle.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionHead")
        output.Write(HtmlTextWriter.TagRightChar)
        output.Write("Image URL")
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserSectionBody")
        output.Write(HtmlTextWriter.TagRightChar)
        txtSingleImage.RenderControl(output)
        cmsSingleImage.RenderControl(output)
        output.WriteEndTag("div")

        output.WriteBeginTag("div")
        output.WriteAttribute("class", "UserDottedLine")
        output.Write(HtmlTextWriter.TagRightChar)
        output.WriteEndTag("div")

    End Sub


    ''' <summary>
    ''' This handles txtList.TextChanged. Because txtList has AutoPostBack, a change posts back and
    ''' the dropdowns are loaded from the site and list names now in the two boxes.
    ''' </summary>
    Protected Sub txtList_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtList.TextChanged
        ' Each dropdown is cleared before it is filled, so a reload never duplicates entries, but
        ' earlier field choices are lost and must be picked again.
        fieldList(ddlTitle)
        fieldList(ddlLong)
        fieldList(ddlLat)
        fieldList(ddlPicture)
        valueList(ddlValues)
    End Sub

    Protected Overrides Sub CreateChildControls()

        ' Every input below is preloaded from the settings already stored on this part.
        Dim selectedWebPart As MapsWebPart = DirectCast(ParentToolPane.SelectedWebPart, MapsWebPart)

        l.Text = "Register for a Google Maps API Key in a New Window"
        l.NavigateUrl = "http://code.google.com/apis/maps/signup.html"
        l.ToolTip = "Google Maps API Key"
        ' The "_new" target opens the link in a separate browser window.
        l.Target = "_new"
        Me.Controls.Add(l)

        ' Client-side handler only; the function comes from the script block registered in
        ' OnPreRender.
        btnBrowse.Attributes.Add("onClick", "LaunchSitePicker()")
        btnBrowse.Text = "Browse..."
        Me.Controls.Add(btnBrowse)
        ' A change in either box submits the page, so the server can react to the new site or
        ' list.
        txtListLocation.AutoPostBack = True
        txtListLocation.Text = selectedWebPart.the_site
        Me.Controls.Add(txtListLocation)
        txtList.AutoPostBack = True
        txtList.Text = selectedWebPart.the_list
        Me.Controls.Add(txtList)

        ' The dropdowns are filled only when a list name is stored; otherwise they stay empty
        ' until a list is typed or picked.
        If Not String.IsNullOrEmpty(selectedWebPart.the_list) Then
            fieldList(ddlTitle)
            fieldList(ddlLong)
            fieldList(ddlLat)
            fieldList(ddlPicture)
            valueList(ddlValues)
        End If

        If Not String.IsNullOrEmpty(selectedWebPart.fieldTitle) Then
            ' FindByValue returns Nothing when the stored field name is not among the items, and
            ' IndexOf then gives -1, which leaves nothing selected. The dropdown must already be
            ' filled by the block above.
            ddlTitle.SelectedIndex = ddlTitle.Items.IndexOf(ddlTitle.Items.FindByValue(selectedWebPart.fieldTitle))
        End If

        ' Latitude, longitude and image selections are restored the same way as the title field.
        If Not String.IsNullOrEmpty(selectedWebPart.fieldLat) Then
            ddlLat.SelectedIndex = ddlLat.Items.IndexOf(ddlLat.Items.FindByValue(selectedWebPart.fieldLat))
        End If
        If Not String.IsNullOrEmpty(selectedWebPart.fieldLong) Then
            ddlLong.SelectedIndex = ddlLong.Items.IndexOf(ddlLong.Items.FindByValue(selectedWebPart.fieldLong))
        End If

        If Not String.IsNullOrEmpty(selectedWebPart.fieldImage) Then
            ddlPicture.SelectedIndex = ddlPicture.Items.IndexOf(ddlPicture.Items.FindByValue(selectedWebPart.fieldImage))
        End If

        ' Adding the dropdowns to Controls lets them take part in postback, so posted selections
        ' load before ApplyChanges reads them.
        Me.Controls.Add(ddlTitle)
        Me.Controls.Add(ddlLong)
        Me.Controls.Add(ddlLat)
        Me.Controls.Add(ddlPicture)

        ' Fixed 80-pixel width keeps the box narrow enough to share a line with its picker button.
        txtImage.Width = System.Web.UI.WebControls.Unit.Pixel(80)
        txtImage.Text = selectedWebPart.defaultImageURL

        Me.Controls.Add(txtImage)
        cmsImage.AssetUrlTextBoxVisible = False
        ' txtImage is already in Controls here, so its ClientID carries this part's
        ' naming-container prefix and matches the id it renders with. Reading it before the Add
        ' could give a different id and point the picker at no box.
        cmsImage.AssetUrlClientID = txtImage.ClientID
        cmsImage.PickerButtonText = "Find"
        Me.Controls.Add(cmsImage)

        If Not String.IsNullOrEmpty(selectedWebPart.MapCentre) Then
            ' A stored MapCentre that is no longer an item ID in ddlValues leaves nothing selected.
            ddlValues.SelectedIndex = ddlValues.Items.IndexOf(ddlValues.Items.FindByValue(selectedWebPart.MapCentre))
        End If
        Me.Controls.Add(ddlValues)

        ' The API key is a plain text box, saved as typed.
        txtKey.Text = selectedWebPart.APIKey
        Me.Controls.Add(txtKey)

        ' The fixed-location values are shown exactly as stored, with no number checking.
        txtLat.Text = selectedWebPart.singleLat
        Me.Controls.Add(txtLat)

        txtLong.Text = selectedWebPart.singleLong
        Me.Controls.Add(txtLong)

        txtTitle.Text = selectedWebPart.singleTitle
        Me.Controls.Add(txtTitle)

        txtSingleImage.Width = System.Web.UI.WebControls.Unit.Pixel(80)
        txtSingleImage.Text = selectedWebPart.singleImageURL

        Me.Controls.Add(txtSingleImage)
        cmsSingleImage.AssetUrlTextBoxVisible = False
        ' As with cmsImage, txtSingleImage is added first so this ClientID matches the rendered
        ' box.
        cmsSingleImage.AssetUrlClientID = txtSingleImage.ClientID
        cmsSingleImage.Width = System.Web.UI.WebControls.Unit.Pixel(80)
        cmsSingleImage.PickerButtonText = "Find"
        Me.Controls.Add(cmsSingleImage)

        Dim dropDownItem As ListItem

        ' Zoom levels run from 17 down to 1, closest first, each value being the level number as
        ' text; only some levels get a descriptive label, and level 1 shows "World Level". With no
        ' stored zoom, the first item, "17", is what the list reports as selected.
        dropDownItem = New ListItem()
        dropDownItem.Text = "17 - Street Level"
        dropDownItem.Value = "17"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "16"
        dropDownItem.Value = "16"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "15"
        dropDownItem.Value = "15"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "14 - Town Level"
        dropDownItem.Value = "14"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "13"
        dropDownItem.Value = "13"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "12"
        dropDownItem.Value = "12"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "11 - City Level"
        dropDownItem.Value = "11"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "10"
        dropDownItem.Value = "10"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "9"
        dropDownItem.Value = "9"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "8 - Region Level"
        dropDownItem.Value = "8"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "7"
        dropDownItem.Value = "7"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "6"
        dropDownItem.Value = "6"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "5 - Country Level"
        dropDownItem.Value = "5"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "4"
        dropDownItem.Value = "4"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "3"
        dropDownItem.Value = "3"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "2"
        dropDownItem.Value = "2"
        ddlZoom.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "World Level"
        dropDownItem.Value = "1"
        ddlZoom.Items.Add(dropDownItem)

        ' The value of each map type is stored as-is in MapType; the text is only what the user
        ' sees.
        dropDownItem = New ListItem()
        dropDownItem.Text = "Normal Map"
        dropDownItem.Value = "G_NORMAL_MAP"
        ddlMapType.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "Hybrid Map"
        dropDownItem.Value = "G_HYBRID_MAP"
        ddlMapType.Items.Add(dropDownItem)
        dropDownItem = New ListItem()
        dropDownItem.Text = "Satellite Map"
        dropDownItem.Value = "G_SATELLITE_MAP"
        ddlMapType.Items.Add(dropDownItem)

        ' Selection is restored only after the items exist, matching the stored value against item
        ' values; a stored "G_HYBRID_MAP" selects "Hybrid Map".
        If Not String.IsNullOrEmpty(selectedWebPart.MapType) Then
            ddlMapType.Items.FindByValue(selectedWebPart.MapType).Selected = True
        End If

        If Not String.IsNullOrEmpty(selectedWebPart.Zoom) Then
            ddlZoom.Items.FindByValue(selectedWebPart.Zoom).Selected = True
        End If

        ' Added after their items are created, so both lists render complete.
        Me.Controls.Add(ddlMapType)
        Me.Controls.Add(ddlZoom)
        ' The base call runs after every child control is in place.
        MyBase.CreateChildControls()

    End Sub


    ''' <summary>
    ''' This clears the given dropdown, fills it with one item per field of the chosen list and
    ''' returns that same dropdown. A site or list that does not exist leaves it empty.
    ''' </summary>
    Function fieldList(ByVal outgoingList As DropDownList) As System.Web.UI.WebControls.DropDownList

        ' Clearing first means each call gives a fresh set of entries, and a failed lookup leaves
        ' the list empty rather than stale.
        outgoingList.Items.Clear()
        Dim list As SPList
        ' OpenWeb takes the site text relative to the current site collection. Lists(name) looks
        ' the list up by its title, so an unknown site or list name fails here and is caught below.
        Try
            ' Using disposes the SPWeb that OpenWeb returns; the site collection comes from the
            ' request context and is left open.
            Using web As SPWeb = SPControl.GetContextSite(Context).OpenWeb(txtListLocation.Text)
                list = web.Lists(txtList.Text)

                Dim field As SPField
                ' One entry is added for each SPField in list.Fields, in collection order.
                For Each field In list.Fields

                    Dim siteListItem As ListItem
                    siteListItem = New ListItem()
                    siteListItem.Text = field.Title
                    ' Text and value are both the field's display title, so CreateChildControls
                    ' restores a choice by title; if two fields share a title, FindByValue matches
                    ' the first.
                    siteListItem.Value = field.Title
                    outgoingList.Items.Add(siteListItem)
                Next
            End Using
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is System.IO.FileNotFoundException
            ' The names are mistyped, cleared or no longer exist: the dropdown stays empty.
        End Try

        ' Returns the same dropdown it was given; the callers in this class rely only on the
        ' filling.
        Return outgoingList

    End Function

    ''' <summary>
    ''' This clears the given dropdown, fills it with one item per list item and returns that same
    ''' dropdown. A site or list that does not exist leaves it empty.
    ''' </summary>
    Function valueList(ByVal outgoingList As DropDownList) As System.Web.UI.WebControls.DropDownList

        ' Clearing first means a failed lookup leaves the list empty rather than holding items
        ' from an earlier list.
        outgoingList.Items.Clear()
        Try
            Using web As SPWeb = SPControl.GetContextSite(Context).OpenWeb(txtListLocation.Text)
                Dim list As SPList = web.Lists(txtList.Text)

                Dim item As SPListItem
                ' One entry is added for each item that list.Items returns.
                For Each item In list.Items

                    Dim siteListItem As ListItem = New ListItem()
                    siteListItem.Text = item.Title
                    ' The item ID becomes the value, so item 7 gives "7", which ApplyChanges
                    ' stores as MapCentre. Titles can repeat, but IDs are distinct within a list.
                    siteListItem.Value = CStr(item.ID)
                    outgoingList.Items.Add(siteListItem)

                Next
            End Using
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is System.IO.FileNotFoundException
            ' As in fieldList, the dropdown stays empty.
        End Try

        ' Returns the dropdown it was given, now filled or empty.
        Return outgoingList

    End Function

End Class
