' The rules that the jobs rest on: the host's list of extensions against the control's, and
' the host space.
Imports System.IO
Imports Xunit

Public Class RestrictedSite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.Extensions=txt, exe"}, {"a.txt", "b.png", "c.exe"})
    End Sub
End Class

Public Class RestrictedTests
    Implements IClassFixture(Of RestrictedSite)

    Private ReadOnly Site As RestrictedSite

    Public Sub New(ByVal site As RestrictedSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub OnlyTypesInBothTheHostAndTheControlListArePickedAndUploaded()
        Assert.Equal({"(None Selected)", "a.txt"}, Site.Options(Site.Get()))
        Site.Upload(Site.Get(), "d.png")
        Site.Upload(Site.Get(), "e.exe")
        Site.Upload(Site.Get(), "f.txt")
        Assert.Equal({"a.txt", "b.png", "c.exe", "f.txt"}, Directory.GetFiles(Site.Docs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class

Public Class StandaloneSite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.Standalone=true", "FileUpload.Extensions=pdf", "FileExtensions=txt"})
    End Sub
End Class

Public Class StandaloneTests
    Implements IClassFixture(Of StandaloneSite)

    Private ReadOnly Site As StandaloneSite

    Public Sub New(ByVal site As StandaloneSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub StandaloneTakesTheControlListWithoutTheHost()
        Site.Upload(Site.Get(), "g.pdf")
        Site.Upload(Site.Get(), "h.txt")
        Assert.Equal({"g.pdf"}, Directory.GetFiles(Site.Docs).Select(Function(f) Path.GetFileName(f)))
    End Sub
End Class

Public Class OpenSite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.Extensions="}, {"a.txt", "c.exe"})
    End Sub
End Class

Public Class OpenTests
    Implements IClassFixture(Of OpenSite)

    Private ReadOnly Site As OpenSite

    Public Sub New(ByVal site As OpenSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub WithoutExtensionsTheHostListApplies()
        Assert.Equal({"(None Selected)", "a.txt"}, Site.Options(Site.Get()))
        Site.Upload(Site.Get(), "h.pdf")
        Site.Upload(Site.Get(), "i.exe")
        Assert.Equal({"a.txt", "c.exe", "h.pdf"}, Directory.GetFiles(Site.Docs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class

Public Class HostSpaceSite
    Inherits Site
    Public Sub New()
        MyBase.New({"HostSpace=1"}, {"a.txt"})
    End Sub
End Class

Public Class HostSpaceTests
    Implements IClassFixture(Of HostSpaceSite)

    Private ReadOnly Site As HostSpaceSite

    Public Sub New(ByVal site As HostSpaceSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub AFileOverTheHostSpaceIsRefusedAndOneWithinIsSaved()
        Dim page As String = Site.Upload(Site.Get(), "big.txt", New Byte(2 * 1024 * 1024) {})
        Assert.Contains("File: 'big.txt' does not fit in the host space", Net.WebUtility.HtmlDecode(page))
        Assert.Contains("type=""file""", page)
        Assert.Equal({"(None Selected)", "a.txt"}, Site.Options(page))
        Site.Upload(Site.Get(), "small.txt")
        Assert.Equal({"a.txt", "small.txt"}, Directory.GetFiles(Site.Docs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class
