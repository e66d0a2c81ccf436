' One test a job of the control, through the example site as a browser drives it.
Imports System.IO
Imports Xunit

''' <summary>
''' Tests each visible job of the upload control end to end through the example site. DefaultSite
''' supplies the shipped web.config with a.txt, b.png and c.exe seeded. JobTests shares one such
''' site across its tests, while tests needing other settings start their own ExampleSite in a Using
''' block. Assertions read the rendered options, result paragraphs and the files on disk.
''' </summary>
Public Class DefaultSite
    Inherits ExampleSite
    Public Sub New()
        MyBase.New({}, {"a.txt", "b.png", "c.exe"})
    End Sub
End Class

''' <summary>
''' As a class fixture the site is shared across all of these tests, so files uploaded by one test
''' appear in the list of another.
''' </summary>
Public Class JobTests
    Implements IClassFixture(Of DefaultSite)

    Private ReadOnly Site As DefaultSite

    Public Sub New(ByVal site As DefaultSite)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub ListsTheFilesOfAllowedTypes()
        Dim page As String = Site.Get()
        ' up.txt and up1.txt come from the upload test and are removed so the result does not
        ' depend on test order; with the default settings c.exe is left out.
        Assert.Equal({"(None Selected)", "b.png", "a.txt"}, ExampleSite.Options(page).Except({"up.txt", "up1.txt"}))
        Assert.DoesNotContain("c.exe", ExampleSite.Options(page))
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
        ' 6 bytes is the length of the default content, the ASCII name "up.txt".
        Assert.Contains("Uploaded: up.txt (6 bytes)", ExampleSite.Results(page))
        Assert.Contains("up.txt", ExampleSite.Options(page))
        page = Site.Upload(Site.Get(), "up.txt")
        ' A second upload of the same name is stored under a numbered name, up1.txt, instead of
        ' replacing the first.
        Assert.True(File.Exists(Path.Combine(Site.Docs, "up1.txt")))
        Assert.Contains("up1.txt", ExampleSite.Options(page))
    End Sub

    <Fact>
    Public Sub UploadCreatesANestedFolderAndNamesTheFileByThePattern()
        Using site As New ExampleSite({"FileUpload.UploadDirectory=/docs/img", "FileUpload.NamingPattern={FileUpload_Date}-{FileUpload_FileName}.{FileUpload_FileExt}"})
            ' The pattern's date part is expected as yyyyMMdd, the file name without extension,
            ' then the extension.
            Dim name As String = Date.Now.ToString("yyyyMMdd") & "-n.txt"
            Dim page As String = site.Upload(site.Get(), "n.txt")
            Assert.True(File.Exists(Path.Combine(site.Docs, "img", name)))
            Assert.Contains(name, ExampleSite.Options(page))
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAFileOfAnotherTypeAndAnUploadWithoutFile()
        Dim before As Integer = Directory.GetFiles(Site.Docs).Length
        Dim page As String = Site.Upload(Site.Get(), "bad.exe")
        Assert.Contains("File: 'bad.exe' is not an allowed file type", Net.WebUtility.HtmlDecode(page))
        Assert.Contains("type=""file""", page)
        ' An upload with no file name and no bytes is also refused; the file count checks that
        ' neither attempt wrote a file.
        Site.Upload(Site.Get(), Nothing, New Byte() {})
        Assert.Equal(before, Directory.GetFiles(Site.Docs).Length)
    End Sub

    <Fact>
    Public Sub SaveHandsOnThePickedFileAndAStoredValueComesBackSelected()
        ' The posted value is the file's path from the site root; Save reports the item text and
        ' this value.
        Dim page As String = Site.Save(Site.Get(), "/Portals/0/docs/a.txt")
        Assert.Equal({"Saved: a.txt = /Portals/0/docs/a.txt"}, ExampleSite.Results(page))
        ' The "file" query value goes through the page's OnLoad preselection and must come back as
        ' the selected option.
        page = Site.Get("?file=/Portals/0/docs/b.png")
        Assert.Contains("<option selected=""selected"" value=""/Portals/0/docs/b.png"">", page)
    End Sub

    <Fact>
    Public Sub UploadOnlyShowsOnlyTheUploadPanelAndUploadOnceHidesItAfterOneUpload()
        Using site As New ExampleSite({"FileUpload.DisplayMode=uploadonly", "FileUpload.UploadOnce=true"})
            Dim page As String = site.Get()
            Assert.DoesNotContain("<select", page)
            Assert.Contains("type=""file""", page)
            page = site.Upload(page, "once.txt")
            Assert.Contains("The file was successfully uploaded.", page)
            ' After one successful upload with UploadOnce, neither the file input nor the Upload
            ' link is rendered again.
            Assert.DoesNotContain("type=""file""", page)
            Assert.DoesNotContain(">Upload<", page)
        End Using
    End Sub

    <Fact>
    Public Sub FileListOnlyShowsTheListWithoutAddNewFile()
        Using site As New ExampleSite({"FileUpload.DisplayMode=filelistonly"}, {"a.txt"})
            Dim page As String = site.Get()
            Assert.Equal({"(None Selected)", "a.txt"}, ExampleSite.Options(page))
            Assert.DoesNotContain("Add New File", page)
        End Using
    End Sub

    <Fact>
    Public Sub UploadAndSelectHandsOnTheUploadedFileOnSave()
        Using site As New ExampleSite({"FileUpload.DisplayMode=uploadandselect"})
            Dim page As String = site.Upload(site.Get(), "s.txt")
            Assert.Contains("The file was successfully uploaded.", page)
            ' No value is picked before Save, yet the uploaded file is what gets saved.
            Assert.Equal({"Saved: s.txt = /Portals/0/docs/s.txt"}, ExampleSite.Results(site.Save(page, Nothing)))
        End Using
    End Sub
End Class
