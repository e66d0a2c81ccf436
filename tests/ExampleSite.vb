' A temporary copy of the example site, served by example/run on a free local port, and a
' browser's part: GET the page, then post back its hidden fields with a link, a button or a file.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Runs a throwaway copy of the example site for tests and drives it like a browser. The
''' constructor copies the built assemblies and web.config into a temporary folder, overrides
''' appSettings, seeds files, starts the run script on a free port and waits until the page answers.
''' Get remembers the URL it fetched, and Post, Click, Upload and Save all post back to that URL.
''' They resend the page's hidden fields so the server sees a real postback. Options and Results
''' scrape the rendered list and messages, and Dispose stops the server and deletes the folder.
''' </summary>
Public Class ExampleSite
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance lets several sites exist side by side without sharing files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "fileupload-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process
    Private ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}
    Private Address As String
    Private Url As String

    ''' <summary>Settings are "key=value" of the appSettings in web.config; files go into Portals/0/docs.</summary>
    Public Sub New(ByVal settings() As String, Optional ByVal files() As String = Nothing)
        Dim example As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test's base directory until a folder holding example/run is found; it
        ' does not stop if no such folder exists.
        Do Until File.Exists(Path.Combine(example, "example", "run"))
            example = Path.GetDirectoryName(example.TrimEnd("/"c))
        Loop
        example = Path.Combine(example, "example")
        Directory.CreateDirectory(Path.Combine(Folder, "bin"))
        Directory.CreateDirectory(Docs)
        For Each dll As String In Directory.GetFiles(Path.Combine(example, "bin"), "*.dll")
            File.Copy(dll, Path.Combine(Folder, "bin", Path.GetFileName(dll)))
        Next
        Dim config As New XmlDocument
        config.Load(Path.Combine(example, "web.config"))
        For Each setting As String In settings
            ' Splits only at the first '=', so a value may contain '=' and
            ' "FileUpload.Extensions=" sets an empty value.
            Dim pair() As String = setting.Split({"="c}, 2)
            ' The key must already exist in web.config; otherwise the selected node is Nothing and
            ' SetAttribute throws.
            CType(config.SelectSingleNode("//appSettings/add[@key='" & pair(0) & "']"), XmlElement).SetAttribute("value", pair(1))
        Next
        config.Save(Path.Combine(Folder, "web.config"))
        For Each name As String In If(files, {})
            ' Each seeded file holds its own name, so "a.txt" is 5 bytes.
            File.WriteAllText(Path.Combine(Docs, name), name)
        Next

        ' Binding to port 0 lets the system pick a free port; the listener is stopped at once so
        ' the server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Address = "http://127.0.0.1:" & port & "/Default.aspx"
        Dim start As New ProcessStartInfo("bash", """" & Path.Combine(example, "run") & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("SITE") = Folder
        start.EnvironmentVariables("PORT") = port.ToString()
        start.EnvironmentVariables("NOBUILD") = "1"
        Server = Process.Start(start)
        Dim deadline As Date = Date.Now.AddSeconds(90)
        Do
            Try
                ' Failures while the server is still starting are ignored; the loop tries every
                ' half second until it gets a 200 or the 90 second deadline passes.
                If Client.GetAsync(Address).Result.StatusCode = HttpStatusCode.OK Then Exit Do
            Catch ex As Exception
            End Try
            If Date.Now > deadline Then Throw New TimeoutException("the example site did not start")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public ReadOnly Property Docs() As String
        Get
            Return Path.Combine(Folder, "Portals", "0", "docs")
        End Get
    End Property

    Public Function [Get](Optional ByVal query As String = "") As String
        ' Kept so that later posts go to the same address, query string included.
        Url = Address & query
        Return Client.GetStringAsync(Url).Result
    End Function

    ''' <summary>Posts the page back with its hidden fields and the given fields; a file goes with
    ''' the page's file input, as a browser sends it (an empty name when none is chosen).</summary>
    Public Function Post(ByVal page As String, ByVal fields As Dictionary(Of String, String), Optional ByVal fileName As String = Nothing, Optional ByVal content() As Byte = Nothing) As String
        Dim form As New MultipartFormDataContent
        For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            ' Hidden fields the caller also passes are skipped, so the caller's value, such as
            ' __EVENTTARGET, wins over the page's.
            If Not fields.ContainsKey(field.Groups(1).Value) Then form.Add(New StringContent(WebUtility.HtmlDecode(field.Groups(2).Value)), field.Groups(1).Value)
        Next
        For Each field In fields
            form.Add(New StringContent(field.Value), field.Key)
        Next
        Dim input As Match = Regex.Match(page, "<input name=""([^""]+)"" type=""file""")
        ' Without content an empty body is sent; a missing name becomes two quote characters,
        ' standing for the empty name a browser sends.
        If input.Success Then form.Add(New ByteArrayContent(If(content, New Byte() {})), input.Groups(1).Value, If(fileName, """"""))
        Return Client.PostAsync(Url, form).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Clicks the link with that text, as its __doPostBack does.</summary>
    Public Function Click(ByVal page As String, ByVal linkText As String, Optional ByVal fileName As String = Nothing, Optional ByVal content() As Byte = Nothing) As String
        ' Apostrophes appear HTML-encoded as &#39; in the rendered link; if no link has that text
        ' the target is an empty string.
        Dim target As String = Regex.Match(page, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & linkText & "<").Groups(1).Value
        Return Post(page, New Dictionary(Of String, String) From {{"__EVENTTARGET", target}}, fileName, content)
    End Function

    ''' <summary>Uploads a file: opens Add New File where the page offers it, then clicks Upload.</summary>
    Public Function Upload(ByVal page As String, ByVal fileName As String, Optional ByVal content() As Byte = Nothing) As String
        ' Opens the panel only when the file input is not already shown, as in uploadonly mode.
        If page.Contains(">Add New File<") AndAlso Not page.Contains("type=""file""") Then page = Click(page, "Add New File")
        ' The default content is the ASCII file name, so uploading "up.txt" sends 6 bytes.
        Return Click(page, "Upload", fileName, If(content, Text.Encoding.ASCII.GetBytes(fileName)))
    End Function

    ''' <summary>Selects a value in the file list and clicks Save.</summary>
    Public Function Save(ByVal page As String, ByVal value As String) As String
        Dim list As String = Regex.Match(page, "<select name=""([^""]+)""").Groups(1).Value
        Dim fields As New Dictionary(Of String, String) From {{"Save", "Save"}}
        ' Uses the first select on the page; if there is none, only the Save button is posted.
        If list.Length > 0 Then fields(list) = value
        Return Post(page, fields)
    End Function

    Public Shared Function Options(ByVal page As String) As String()
        ' Returns option texts in page order, selected or not.
        Return (From m As Match In Regex.Matches(page, "<option (?:selected=""selected"" )?value=""[^""]*"">([^<]*)<") Select m.Groups(1).Value).ToArray()
    End Function

    Public Shared Function Results(ByVal page As String) As String()
        Return (From m As Match In Regex.Matches(page, "<p class=""result"">([^<]*)<") Select WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM through kill so the run script can shut down, then waits up to 20 seconds
        ' before deleting the folder.
        Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
        Server.WaitForExit(20000)
        Directory.Delete(Folder, True)
    End Sub
End Class
