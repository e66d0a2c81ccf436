' The form host's part, as it runs a form in a portal page: the module holds the FileUpload
' control, whose attributes come from the form's template (here web.config's "FileUpload." keys).
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports DotNetNuke.Entities.Modules
Imports ObneVio.XMod.Extensibility

''' <summary>
''' Hosts the upload control the way a form host runs it in a portal page. OnInit builds the page,
''' nests the control inside a portal module and sets the control's properties from appSettings keys
''' that start with "FileUpload.". OnLoad starts the control on the first request and can preselect
''' a stored value. Save and Cancel call the control's hooks around the host's own work. The same
''' FormId and module go to every hook, and every message passes through Show into one Literal that
''' the tests read.
''' </summary>
Public Class DefaultPage
    Inherits Page

    Const FormId As Integer = 1
    Private ReadOnly PortalModule As New PortalModuleBase
    Private WithEvents Upload As New ObneVio.XModControls.FileUpload
    Private WithEvents SaveButton As New Button With {.ID = "Save", .Text = "Save"}
    Private WithEvents CancelButton As New Button With {.ID = "Cancel", .Text = "Cancel"}
    ''' <summary>
    ''' View state is off, so each response shows only the messages of that request.
    ''' </summary>
    Private ReadOnly Result As New Literal With {.EnableViewState = False}

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Dim form As New HtmlForm With {.ID = "Form"}
        Controls.Add(New LiteralControl("<html><body>"))
        Controls.Add(form)
        Controls.Add(New LiteralControl("</body></html>"))
        Upload.ID = "FileUpload"
        For Each key As String In WebConfigurationManager.AppSettings.AllKeys
            If key.StartsWith("FileUpload.") Then
                ' Substring(11) drops the 11-character prefix, so the key "FileUpload.DisplayMode"
                ' with value "uploadonly" sets DisplayMode to "uploadonly"; CallByName converts
                ' the string to the property's type, and a key that names no property throws.
                CallByName(Upload, key.Substring(11), CallType.Let, WebConfigurationManager.AppSettings(key))
            End If
        Next
        PortalModule.ID = "Module"
        ' The control sits inside the module so that the module, and with it Server, is part of
        ' the page.
        PortalModule.Controls.Add(Upload)
        form.Controls.Add(PortalModule)
        form.Controls.Add(SaveButton)
        form.Controls.Add(CancelButton)
        form.Controls.Add(Result)
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Postbacks return here, so InitFormControl and the preselection run only on a plain GET
        ' and do not overwrite what the user posted.
        If IsPostBack Then Return
        Upload.InitFormControl(FormId, PortalModule)
        Dim stored As String = Request.QueryString("file")
        If stored IsNot Nothing Then
            ' A stored value such as "/Portals/0/docs/b.png" becomes one item with text "b.png"
            ' and the full path as its value.
            Dim item As New FormControlListItem With {.ItemText = IO.Path.GetFileName(stored), .ItemValue = stored}
            Upload.SelectedItems = New ArrayList From {item}
        End If
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
        ' Save runs in the order BeforeFormSave, then reading SelectedItems, then AfterFormSave.
        Upload.BeforeFormSave(FormId, PortalModule)
        For Each item As FormControlListItem In Upload.SelectedItems
            Show("Saved: " & item.ItemText & " = " & item.ItemValue)
        Next
        Upload.AfterFormSave(FormId, PortalModule)
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Click
        Upload.FormCancel(FormId, PortalModule)
        Show("Cancelled")
    End Sub

    Private Sub Upload_UploadComplete(ByVal UploadedFile As IO.FileInfo) Handles Upload.UploadComplete
        Show("Uploaded: " & UploadedFile.Name & " (" & UploadedFile.Length & " bytes)")
    End Sub

    Private Sub Show(ByVal text As String)
        ' Appends rather than replaces, so one request can show several lines; HtmlEncode keeps
        ' file names from being read as markup.
        Result.Text &= "<p class=""result"">" & Server.HtmlEncode(text) & "</p>"
    End Sub
End Class
