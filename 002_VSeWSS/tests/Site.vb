Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports SharePointHost

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host with the VB web part's page, and what a person reads off and fills in on it.
''' </summary>
Module Site
    Public Const Page As String = "/MapsWebPart.aspx"
    Private ReadOnly siteHost As New Lazy(Of SiteHost)(Function() SharePointHost.SiteHost.Create("site.xml"))

    Public ReadOnly Property Host As SiteHost
        Get
            Return siteHost.Value
        End Get
    End Property

    ''' <summary>The settings of a map of the sample list Places, centred on item 3 (Library, which has no picture).</summary>
    Function Places() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"APIKey", "KEY"}, {"Zoom", "14"}, {"MapType", "G_NORMAL_MAP"}, {"the_site", "offices"}, {"the_list", "Places"},
            {"fieldTitle", "Title"}, {"fieldLat", "Latitude"}, {"fieldLong", "Longitude"}, {"fieldImage", "Picture"},
            {"defaultImageURL", "/Style Library/default.png"}, {"MapCentre", "3"}}
    End Function

    Function Show(settings As Dictionary(Of String, String), Optional query As String = "") As Reply
        Host.Store(Page, settings)
        Return Host.Get(Page & query)
    End Function

    ''' <summary>The values that the page's form posts back as it stands.</summary>
    Function Form(html As String) As NameValueCollection
        Dim values As New NameValueCollection
        For Each input As Match In Regex.Matches(html, "<input ([^>]*type=""(?:text|hidden)""[^>]*)>")
            values(Regex.Match(input.Value, "name=""([^""]*)""").Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        For Each selectList As Match In Regex.Matches(html, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Matches(selectList.Groups(2).Value, "<option( selected=""selected"")? value=""([^""]*)""").Cast(Of Match).OrderBy(Function(o) o.Groups(1).Length = 0).FirstOrDefault()
            If chosen IsNot Nothing Then values(selectList.Groups(1).Value) = chosen.Groups(2).Value
        Next
        Return values
    End Function

    ''' <summary>An attribute (the name, by default) of the first input or select after a label.</summary>
    Function After(html As String, label As String, Optional attribute As String = "name") As String
        Return New Regex("<(?:input|select)[^>]*\b" & attribute & "=""([^""]*)""").Match(html, html.IndexOf(label)).Groups(1).Value
    End Function

    ''' <summary>The values of the select after a label, the selected one marked with a *.</summary>
    Function Options(html As String, label As String) As String
        Dim selectList = Regex.Match(html.Substring(html.IndexOf(label)), "<select.*?</select>", RegexOptions.Singleline).Value
        Return String.Join(",", Regex.Matches(selectList, "<option( selected=""selected"")? value=""([^""]*)""").Cast(Of Match).Select(Function(o) o.Groups(2).Value & If(o.Groups(1).Length > 0, "*", "")))
    End Function

    ''' <summary>Opens a page of the host in headless Chromium, the Maps API taken from the host, and gives the DOM once its timers have run.</summary>
    Function Chromium(path As String) As String
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Program.Listen(Host, port)
        Dim start As New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking --disable-component-update --disable-sync --user-data-dir=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()) &
            " --host-resolver-rules=""MAP maps.google.com 127.0.0.1:" & port & """ --virtual-time-budget=5000 --dump-dom http://127.0.0.1:" & port & path) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using browser = Process.Start(start)
            browser.BeginErrorReadLine()
            Dim dom = browser.StandardOutput.ReadToEnd()
            browser.WaitForExit(60000)
            Return dom
        End Using
    End Function
End Module
