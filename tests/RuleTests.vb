' The rules that the jobs rest on: the host's list of extensions against the control's, and
' the host space.
Imports System.IO
Imports Xunit

''' <summary>
''' Checks which file types the control lists and accepts when the host's list, the control's own
''' list and Standalone are combined, and checks the host space limit. Each test starts its own site
''' and judges uploads by the files that end up in the docs folder.
''' </summary>
Public Class RuleTests

    Private Shared Function Saved(ByVal site As ExampleSite) As String()
        ' Top-level file names only, sorted, so the seeded files and the saved uploads can be
        ' compared as one array.
        Return Directory.GetFiles(site.Docs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub OnlyTypesInBothTheHostAndTheControlListArePickedAndUploaded()
        Using site As New ExampleSite({"FileUpload.Extensions=txt, exe"}, {"a.txt", "b.png", "c.exe"})
            Assert.Equal({"(None Selected)", "a.txt"}, ExampleSite.Options(site.Get()))
            site.Upload(site.Get(), "d.png")
            site.Upload(site.Get(), "e.exe")
            site.Upload(site.Get(), "f.txt")
            ' d.png and e.exe are refused, since each is missing from one of the two lists; only
            ' f.txt joins the seeded files.
            Assert.Equal({"a.txt", "b.png", "c.exe", "f.txt"}, Saved(site))
        End Using
        ' With control list "c" and host list "c,txt", m.txt is in the host list only and is
        ' refused.
        Using site As New ExampleSite({"FileUpload.Extensions=c", "FileExtensions=c,txt"})
            site.Upload(site.Get(), "m.txt")
            site.Upload(site.Get(), "m.c")
            Assert.Equal({"m.c"}, Saved(site))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutExtensionsTheHostListApplies()
        ' An empty control list leaves the host list alone in force: h.pdf is saved, while i.exe
        ' is neither listed nor saved.
        Using site As New ExampleSite({"FileUpload.Extensions="}, {"a.txt", "c.exe"})
            Assert.Equal({"(None Selected)", "a.txt"}, ExampleSite.Options(site.Get()))
            site.Upload(site.Get(), "h.pdf")
            site.Upload(site.Get(), "i.exe")
            Assert.Equal({"a.txt", "c.exe", "h.pdf"}, Saved(site))
        End Using
    End Sub

    <Fact>
    Public Sub StandaloneTakesTheControlListWithoutTheHost()
        Using site As New ExampleSite({"FileUpload.Standalone=true", "FileUpload.Extensions=pdf", "FileExtensions=txt"})
            site.Upload(site.Get(), "g.pdf")
            site.Upload(site.Get(), "h.txt")
            Assert.Equal({"g.pdf"}, Saved(site))
        End Using
    End Sub

    <Fact>
    Public Sub AFileOverTheHostSpaceIsRefusedAndOneWithinIsSaved()
        Using site As New ExampleSite({"HostSpace=1"}, {"a.txt"})
            ' New Byte(n) has n+1 elements, so 2,097,153 bytes against a 1 MB limit of 1,048,576
            ' bytes; small.txt is 9 bytes and fits.
            Dim page As String = site.Upload(site.Get(), "big.txt", New Byte(2 * 1024 * 1024) {})
            Assert.Contains("File: 'big.txt' does not fit in the host space", Net.WebUtility.HtmlDecode(page))
            Assert.Contains("type=""file""", page)
            Assert.Equal({"(None Selected)", "a.txt"}, ExampleSite.Options(page))
            site.Upload(site.Get(), "small.txt")
            Assert.Equal({"a.txt", "small.txt"}, Saved(site))
        End Using
    End Sub
End Class
