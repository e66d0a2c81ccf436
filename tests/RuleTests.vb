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
