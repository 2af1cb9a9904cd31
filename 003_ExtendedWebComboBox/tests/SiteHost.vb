Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' A copy of the example site, with the test pages of this assembly, served by
''' scripts/serve-site.sh (nginx and fastcgi-mono-server4) on free loopback ports until disposed.
''' </summary>
Public Class SiteHost
    Implements IDisposable

    ''' <summary>
    ''' The bash process that runs the serve script; Dispose kills it by its id.
    ''' </summary>
    Private ReadOnly server As Process
    ''' <summary>
    ''' Always ends with a slash, so page names and WebResource paths are appended directly.
    ''' </summary>
    Public ReadOnly BaseUrl As String
    Private ReadOnly siteDir As String

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder to the folder holding the serve script; if none is
        ' found, GetDirectoryName returns Nothing at the file-system root and Path.Combine throws.
        While Not File.Exists(Path.Combine(root, "scripts/serve-site.sh"))
            root = Path.GetDirectoryName(root)
        End While
        ' A GUID suffix gives each fixture instance its own copy, which Dispose deletes.
        siteDir = Path.Combine(Path.GetTempPath(), "combobox-site-" & Guid.NewGuid().ToString("N"))
        CopyDir(Path.Combine(root, "003_ExtendedWebComboBox/example"), siteDir)
        ' The test assembly goes into bin so that the Inherits attribute of TwoBoxes.aspx resolves
        ' to TwoBoxesPage.
        File.Copy(GetType(SiteHost).Assembly.Location, Path.Combine(siteDir, "bin", Path.GetFileName(GetType(SiteHost).Assembly.Location)))
        ' AutoEventWireup is false, which is why TwoBoxesPage overrides OnLoad instead of handling
        ' Load; both boxes declare Code as their single key column.
        File.WriteAllText(Path.Combine(siteDir, "TwoBoxes.aspx"),
            "<%@ Page AutoEventWireup=""false"" Inherits=""ExtendedWebComboBox.Tests.TwoBoxesPage"" %>" &
            "<%@ Register Assembly=""ExtendedWebComboBox"" Namespace=""ExtendedWebComboBox"" TagPrefix=""ewc"" %>" &
            "<form id=""form1"" runat=""server"">" &
            "<ewc:MultiColumnComboBox ID=""first"" runat=""server""><Columns><ewc:Column DataField=""Code"" KeyColumn=""true"" /></Columns></ewc:MultiColumnComboBox>" &
            "<ewc:MultiColumnComboBox ID=""second"" runat=""server""><Columns><ewc:Column DataField=""Code"" KeyColumn=""true"" /></Columns></ewc:MultiColumnComboBox>" &
            "<asp:Button ID=""btnSubmit"" runat=""server"" Text=""Submit"" /><asp:ValidationSummary ID=""vsErrors"" runat=""server"" /></form>")
        ' One port for nginx to listen on and one for the FastCGI server behind it.
        Dim port As Integer = FreePort(), fcgiPort As Integer = FreePort()
        BaseUrl = "http://127.0.0.1:" & port & "/"
        Dim start As New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" {2} {3}", Path.Combine(root, "scripts/serve-site.sh"), siteDir, port, fcgiPort))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        server = Process.Start(start)
        ' Up to 120 tries 500 ms apart, about a minute, before giving up.
        For i As Integer = 1 To 120
            Try
                [Get]("Default.aspx")
                Return
            ' nginx answers 502 until fastcgi-mono-server4 listens.
            Catch ex As WebException When ex.Response IsNot Nothing AndAlso CType(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.BadGateway
                Return
            Catch ex As WebException
                ' No response at all (connection refused) or a 502 means the server is not ready
                ' yet.
                Threading.Thread.Sleep(500)
            End Try
        Next
        Throw New TimeoutException("the site did not start")
    End Sub

    Public Function [Get](ByVal page As String) As String
        Using client As New WebClient()
            ' DownloadString throws WebException on a non-success status, which the startup loop
            ' depends on.
            Return client.DownloadString(BaseUrl & page)
        End Using
    End Function

    ''' <summary>Posts the page's form back as the browser does, with the given fields on top.</summary>
    Public Function PostBack(ByVal page As String, ByVal html As String, ByVal ParamArray fields As String()) As String
        Dim form As New Specialized.NameValueCollection()
        ' Copies hidden fields such as view state, decoding them because the page HTML-encodes
        ' values; the pattern needs name, id and value in that order and a name of word characters
        ' only.
        For Each hidden As Match In Regex.Matches(html, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(hidden.Groups(1).Value) = WebUtility.HtmlDecode(hidden.Groups(2).Value)
        Next
        ' fields holds name/value pairs that override the hidden ones; an odd count fails on the
        ' missing value.
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Using client As New WebClient()
            ' UploadValues posts the form URL-encoded, and the response bytes are read as UTF-8.
            Return Text.Encoding.UTF8.GetString(client.UploadValues(BaseUrl & page, form))
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port, which is released again so the server can
        ' bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Sub CopyDir(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each folder As String In Directory.GetDirectories(source)
            ' obj folders are left out of the copy at every level.
            If Path.GetFileName(folder) <> "obj" Then CopyDir(folder, Path.Combine(target, Path.GetFileName(folder)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Signals the bash process, waits up to ten seconds for it to exit, then removes the site
        ' copy.
        Process.Start("kill", server.Id.ToString()).WaitForExit()
        server.WaitForExit(10000)
        Directory.Delete(siteDir, True)
    End Sub
End Class

''' <summary>The code-behind of the fixture's TwoBoxes.aspx: two combo boxes bound to one table.</summary>
Public Class TwoBoxesPage
    Inherits System.Web.UI.Page

    Protected first As MultiColumnComboBox
    Protected second As MultiColumnComboBox

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Binds only on the first request; both boxes get the same one-row table whose Code is A1.
        If Not IsPostBack Then
            Dim codes As New DataTable()
            codes.Columns.Add("Code")
            codes.Rows.Add("A1")
            first.DataSource = codes
            first.DataBind()
            second.DataSource = codes
            second.DataBind()
        End If
    End Sub
End Class
