' One test a job of the control, through the example site as a browser drives it.
Imports System.IO
Imports Xunit

Public Class DefaultSite
    Inherits Site
    Public Sub New()
        MyBase.New({}, {"a.txt", "b.png", "c.exe"})
    End Sub
End Class

Public Class JobTests
    Implements IClassFixture(Of DefaultSite)

    Private ReadOnly Site As DefaultSite

    Public Sub New(ByVal site As DefaultSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub ListsTheFilesOfAllowedTypes()
        Dim page As String = Site.Get()
        Assert.Equal({"(None Selected)", "b.png", "a.txt"}, Site.Options(page).Where(Function(o) o.Length = 5 OrElse o.StartsWith("(")))
        Assert.DoesNotContain("c.exe", Site.Options(page))
        Assert.Contains(">Add New File<", page)
    End Sub

    <Fact>
    Public Sub AddNewFileOpensTheUploadPanelBesideTheList()
        Dim page As String = Site.Click(Site.Get(), "Add New File")
        Assert.Contains("type=""file""", page)
        Assert.Contains(">Upload<", page)
        Assert.Contains("<select", page)
    End Sub

    <Fact>
    Public Sub UploadSavesTheFileAndNumbersTheSameNameAgain()
        Dim page As String = Site.Upload(Site.Get(), "up.txt")
        Assert.True(File.Exists(Path.Combine(Site.Docs, "up.txt")))
        Assert.Contains("Uploaded: up.txt (6 bytes)", Site.Results(page))
        Assert.Contains("up.txt", Site.Options(page))
        page = Site.Upload(Site.Get(), "up.txt")
        Assert.True(File.Exists(Path.Combine(Site.Docs, "up1.txt")))
        Assert.Contains("up1.txt", Site.Options(page))
    End Sub

    <Fact>
    Public Sub RefusesAFileOfAnotherTypeAndAnUploadWithoutFile()
        Dim before As Integer = Directory.GetFiles(Site.Docs).Length
        Dim page As String = Site.Upload(Site.Get(), "bad.exe")
        Assert.Contains("File: 'bad.exe' is not an allowed file type", Net.WebUtility.HtmlDecode(page))
        Assert.Contains("type=""file""", page)
        Site.Upload(Site.Get(), Nothing, New Byte() {})
        Assert.Equal(before, Directory.GetFiles(Site.Docs).Length)
    End Sub

    <Fact>
    Public Sub SaveHandsOnThePickedFileAndAStoredValueComesBackSelected()
        Dim page As String = Site.Save(Site.Get(), "/Portals/0/docs/a.txt")
        Assert.Equal({"Saved: a.txt = /Portals/0/docs/a.txt"}, Site.Results(page))
        page = Site.Get("?file=/Portals/0/docs/b.png")
        Assert.Contains("<option selected=""selected"" value=""/Portals/0/docs/b.png"">", page)
    End Sub
End Class

Public Class NestedPatternSite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.UploadDirectory=/docs/img", "FileUpload.NamingPattern={FileUpload_Date}-{FileUpload_FileName}.{FileUpload_FileExt}"})
    End Sub
End Class

Public Class NestedPatternTests
    Implements IClassFixture(Of NestedPatternSite)

    Private ReadOnly Site As NestedPatternSite

    Public Sub New(ByVal site As NestedPatternSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub UploadCreatesTheNestedFolderAndNamesTheFileByThePattern()
        Dim name As String = Date.Now.ToString("yyyyMMdd") & "-n.txt"
        Dim page As String = Site.Upload(Site.Get(), "n.txt")
        Assert.True(File.Exists(Path.Combine(Site.Docs, "img", name)))
        Assert.Contains(name, Site.Options(page))
    End Sub
End Class

Public Class UploadOnlySite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.DisplayMode=uploadonly", "FileUpload.UploadOnce=true"})
    End Sub
End Class

Public Class UploadOnlyTests
    Implements IClassFixture(Of UploadOnlySite)

    Private ReadOnly Site As UploadOnlySite

    Public Sub New(ByVal site As UploadOnlySite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub ShowsOnlyTheUploadPanelAndHidesItAfterOneUpload()
        Dim page As String = Site.Get()
        Assert.DoesNotContain("<select", page)
        Assert.Contains("type=""file""", page)
        page = Site.Upload(page, "once.txt")
        Assert.Contains("The file was successfully uploaded.", page)
        Assert.DoesNotContain("type=""file""", page)
        Assert.DoesNotContain(">Upload<", page)
    End Sub
End Class

Public Class FileListOnlySite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.DisplayMode=filelistonly"}, {"a.txt"})
    End Sub
End Class

Public Class FileListOnlyTests
    Implements IClassFixture(Of FileListOnlySite)

    Private ReadOnly Site As FileListOnlySite

    Public Sub New(ByVal site As FileListOnlySite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub ShowsTheListWithoutAddNewFile()
        Dim page As String = Site.Get()
        Assert.Equal({"(None Selected)", "a.txt"}, Site.Options(page))
        Assert.DoesNotContain("Add New File", page)
    End Sub
End Class

Public Class UploadAndSelectSite
    Inherits Site
    Public Sub New()
        MyBase.New({"FileUpload.DisplayMode=uploadandselect"})
    End Sub
End Class

Public Class UploadAndSelectTests
    Implements IClassFixture(Of UploadAndSelectSite)

    Private ReadOnly Site As UploadAndSelectSite

    Public Sub New(ByVal site As UploadAndSelectSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub SaveHandsOnTheUploadedFile()
        Dim page As String = Site.Upload(Site.Get(), "s.txt")
        Assert.Contains("The file was successfully uploaded.", page)
        Assert.Equal({"Saved: s.txt = /Portals/0/docs/s.txt"}, Site.Results(Site.Save(page, Nothing)))
    End Sub
End Class
