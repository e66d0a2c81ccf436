Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ObneVio.XMod.Extensibility
Imports DotNetNuke.Entities

<DefaultProperty("Text"), ToolboxData("<{0}:FileUpload runat=server></{0}:FileUpload>")> _
Public Class FileUpload
    Inherits WebControl
    Implements INamingContainer, IFormControl

    '==========================================================================
    ' fields
    '==========================================================================
    Private _HostFileExtensions As String
    ''' <summary>
    ''' If defined in the naming pattern this placeholder will be replaced
    ''' with the actual filename
    ''' </summary>
    ''' <remarks>For instance, in the form of {FileUpload_FileName}</remarks>
    Const PLACEHOLDER_FILENAME As String = "{FileUpload_FileName}"
    ''' <summary>
    ''' If defined in the naming pattern this placeholder will be replaced 
    ''' with the actual file extension
    ''' </summary>
    ''' <remarks>For instance in the form of {FileUpload_FileExt}</remarks>
    Const PLACEHOLDER_FILEEXT As String = "{FileUpload_FileExt}"
    ''' <summary>
    ''' If defined in the naming pattern this placeholder will be replaced 
    ''' with the current date using format yyyyMMdd (no placeholders allowed 
    ''' for formatting - in the future support for some specific formatting could 
    ''' be added)
    ''' </summary>
    ''' <remarks>For instance in the form of {FileUpload_Date}</remarks>
    Const PLACEHOLDER_DATE As String = "{FileUpload_Date}"
    ''' <summary>
    ''' If defined in the naming pattern this placeholder will be replaced 
    ''' with the current time using format hhmmss (no placeholders allowed 
    ''' for formatting - in the future support for some specific formatting could 
    ''' be added)
    ''' </summary>
    ''' <remarks>For instance in the form of {FileUpload_Time}</remarks>
    Const PLACEHOLDER_TIME As String = "{FileUpload_Time}"

    Private _CssClassLink As String
    Private _UploadLinkText As String = "Upload"

    Private _PortalUploadDirectory As String = ""
    Private _PortalUploadDirectoryMapped As String = ""
    Private _PortalId As Integer = -1
    Private _HostSpace As Integer = 0
    Private _UploadDirectory As String = ""
    Private _Extensions As String = ""
    Private _Overwrite As Boolean
    Private _NamingPattern As String
    Private _Standalone As Boolean
    Private _UploadOnce As Boolean
    Private _DisplayMode As String
    Private _ListWidth As Unit

    Private _ListCssClass As String

    Private _IncludeNoneSelected As Boolean
    Private _SelectedFileName As String
    Private _SelectedFilePath As String

    Protected WithEvents ctrlFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents btnUpload As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents ddlInternalFiles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnAddNew As System.Web.UI.WebControls.LinkButton
    Private _AddNewLinkText As String
    Protected WithEvents pnlFilePicker As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlUpload As System.Web.UI.WebControls.Panel

    Private _UploadSuccessMsg As String
    Private _NoneSelectedText As String

    '==========================================================================
    ' events
    '==========================================================================
    Public Delegate Sub UploadCompleteEventHandler(ByVal UploadedFile As System.IO.FileInfo)
    Public Event UploadComplete As UploadCompleteEventHandler

    '==========================================================================
    ' properties
    '==========================================================================
    Public Property ListWidth() As Unit
        Get
            Return _ListWidth
        End Get
        Set(ByVal Value As Unit)
            _ListWidth = Value
        End Set
    End Property

    Public Property CssClassLink() As String
        Get
            Return _CssClassLink
        End Get
        Set(ByVal PropValue As String)
            _CssClassLink = PropValue
        End Set
    End Property

    Public Property UploadLinkText() As String
        Get
            ' Text kept in ViewState survives postbacks; when none was set, "Upload" is used.
            If Not (Me.ViewState("UploadLinkText") Is Nothing) Then
                Return CStr(Me.ViewState("UploadLinkText"))
            Else
                Return "Upload"
            End If
        End Get
        Set(ByVal PropValue As String)
            Me.ViewState("UploadLinkText") = PropValue
        End Set
    End Property

    ''' <summary>
    ''' Specifies the target directory for files to upload to. The path is always
    ''' evaluated relative to the portal's home directory
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UploadDirectory() As String
        Get
            Return _UploadDirectory
        End Get
        Set(ByVal PropVal As String)
            _UploadDirectory = PropVal
        End Set
    End Property

    ''' <summary>
    ''' Defines the allowed file extensions for the current control. These
    ''' extensions must also be defined on the host level.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Extensions() As String
        Get
            Return _Extensions
        End Get
        Set(ByVal PropVal As String)
            ' Spaces are removed so that entries split on commas compare exactly.
            If PropVal Is Nothing Then PropVal = ""
            PropVal = PropVal.Replace(" ", "")
            _Extensions = PropVal
            Me.ViewState.Item("Extensions") = _Extensions
        End Set
    End Property

    ''' <summary>
    ''' Defines if the control will overwrite existing files or uploaded files
    ''' will be be renamed if file with the same name exists
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Overwrite() As Boolean
        Get
            Return _Overwrite
        End Get
        Set(ByVal PropVal As Boolean)
            _Overwrite = PropVal
        End Set
    End Property

    ''' <summary>
    ''' Specifies the naming pattern the file will be saved on upload. The 
    ''' naming pattern can consist from static text, placeholders and the original
    ''' filename.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' If not specified, the original filename will be used. 
    ''' 
    ''' Placeholders
    '''     {FileUpload_FileName} - will use the original filename
    '''     {FileUpload_FileExt} - will use the original file extension
    '''     {FileUpload_Date} - will use the current date formatted as yyyyMMdd
    '''     {FileUpload_Time} - will use the current time formatted as hhmmss
    ''' 
    ''' Pattern examples:
    '''     {FileUpload_Date}-{FileUpload_Time}-{FileUpload_FileName}.{FileUpload_FileExt} -> 20061107-093859-sample.txt
    ''' </remarks>
    Public Property NamingPattern() As String
        Get
            Return _NamingPattern
        End Get
        Set(ByVal Value As String)
            _NamingPattern = Value
        End Set
    End Property

    Public Property Standalone() As Boolean
        Get
            Return _Standalone
        End Get
        Set(ByVal Value As Boolean)
            _Standalone = Value
        End Set
    End Property

    Public Property UploadOnce() As Boolean
        Get
            Return _UploadOnce
        End Get
        Set(ByVal Value As Boolean)
            _UploadOnce = Value
        End Set
    End Property

    Public Property DisplayMode() As String
        '; Can be set to either UploadOnly, FileListOnly or UploadAndSelect
        Get
            Return _DisplayMode
        End Get
        Set(ByVal PropValue As String)
            ' The value is stored trimmed and lower-cased, and unknown or empty values fall back
            ' to "default". The rest of the control compares against these lower-case literals.
            ' CreateChildControls reads the value, so it must be set before the child controls are
            ' created.
            If PropValue Is Nothing OrElse PropValue.Length = 0 Then
                _DisplayMode = "default"
            Else
                Select Case PropValue.Trim.ToLower
                    Case "uploadonly", "filelistonly", "uploadandselect"
                        _DisplayMode = PropValue.Trim.ToLower
                    Case Else
                        _DisplayMode = "default"
                End Select
            End If
        End Set
    End Property

    Public Property UploadSuccessMsg() As String
        Get
            Return _UploadSuccessMsg
        End Get
        Set(ByVal Value As String)
            _UploadSuccessMsg = Value
        End Set
    End Property

    Public Property NoneSelected() As Boolean
        '; Whether to include a "(None selected)" record or not
        Get
            Return _IncludeNoneSelected
        End Get
        Set(ByVal Value As Boolean)
            _IncludeNoneSelected = Value
        End Set
    End Property
    Public Property NoneSelectedText() As String
        Get
            If Not (Me.ViewState("NoneSelectedText") Is Nothing) Then
                Return CStr(Me.ViewState("NoneSelectedText"))
            Else
                Return "(None Selected)"
            End If
        End Get
        Set(ByVal PropValue As String)
            Me.ViewState("NoneSelectedText") = PropValue
        End Set
    End Property

    Public Property SelectedFileName() As String
        Get
            Return _SelectedFileName
        End Get
        Set(ByVal Value As String)
            _SelectedFileName = Value
        End Set
    End Property

    Public Property SelectedFilePath() As String
        Get
            Return _SelectedFilePath
        End Get
        Set(ByVal Value As String)
            _SelectedFilePath = Value
        End Set
    End Property

    Public Property AddNewLinkText() As String
        Get
            If Not (Me.ViewState("AddNewLinkText") Is Nothing) Then
                Return CStr(Me.ViewState("AddNewLinkText"))
            Else
                Return "Add New File"
            End If
        End Get
        Set(ByVal PropValue As String)
            Me.ViewState("AddNewLinkText") = PropValue
        End Set
    End Property

    '==========================================================================
    ' constructor
    '==========================================================================
    Public Sub New()
        MyBase.New()
        _CssClassLink = ""
        Me.Visible = True
        _Overwrite = False
        _Standalone = False
        _AddNewLinkText = "Add New File"
        _IncludeNoneSelected = True
        _DisplayMode = "default"
        _UploadSuccessMsg = "The file was successfully uploaded."
    End Sub

    Protected Overrides Sub CreateChildControls()
        Me.pnlFilePicker = New Panel
        With Me.pnlFilePicker
            .Visible = True
        End With

        Me.ddlInternalFiles = New DropDownList
        With Me.ddlInternalFiles
            .Visible = True
            .Width = Me._ListWidth
            If Me.CssClass.Length > 0 Then
                .Attributes("class") = Me.CssClass
            End If
            ' The control renders only its children (see Render), so its own class and style are
            ' copied onto the inner list and file input.
            If Me.Style.Count > 0 Then
                .Attributes("style") = Me.Attributes("style")
            End If
        End With
        Me.pnlFilePicker.Controls.Add(Me.ddlInternalFiles)

        Dim ctrlSpacer_DDL As Literal
        ctrlSpacer_DDL = New Literal
        ctrlSpacer_DDL.Text = "&nbsp;"
        Me.pnlFilePicker.Controls.Add(ctrlSpacer_DDL)

        Me.btnAddNew = New LinkButton
        With Me.btnAddNew
            If _DisplayMode = "filelistonly" Then
                .Visible = False
            Else
                .Visible = True
            End If
            .Text = Me.AddNewLinkText

            If _CssClassLink.Length > 0 Then
                .CssClass = _CssClassLink
            End If

            ' Opening the upload panel does not validate the rest of the form.
            .CausesValidation = False
        End With

        Me.pnlFilePicker.Controls.Add(Me.btnAddNew)
        Me.Controls.Add(Me.pnlFilePicker)

        Me.pnlUpload = New Panel
        With Me.pnlUpload
            .Visible = False
        End With

        Me.ctrlFile = New HtmlControls.HtmlInputFile
        With Me.ctrlFile
            .Visible = Me.Visible
            If Me.CssClass.Length > 0 Then
                .Attributes("class") = Me.CssClass
            End If
            If Me.Style.Count > 0 Then
                .Attributes("style") = Me.Attributes("style")
            End If
        End With

        Me.pnlUpload.Controls.Add(Me.ctrlFile)

        Dim ctrlSpacer As Literal

        ctrlSpacer = New Literal
        ctrlSpacer.Text = "&nbsp;"
        Me.pnlUpload.Controls.Add(ctrlSpacer)

        Me.btnUpload = New LinkButton

        With Me.btnUpload
            .Visible = Me.Visible
            .Text = Me.UploadLinkText
            If _CssClassLink.Length > 0 Then
                .CssClass = Me._CssClassLink
            End If
        End With
        Me.pnlUpload.Controls.Add(Me.btnUpload)

        ctrlSpacer = New Literal
        ctrlSpacer.Text = "&nbsp;"
        Me.pnlUpload.Controls.Add(ctrlSpacer)

        Me.lblMessage = New Label
        With Me.lblMessage
            .Text = ""
            .Visible = False
            .CssClass = "Normal"
        End With
        Me.pnlUpload.Controls.Add(Me.lblMessage)

        Me.Controls.Add(Me.pnlUpload)

        ' "filelistonly" matches neither branch, so the picker stays shown and the upload panel
        ' stays hidden. Its Add New link is hidden above.
        If _DisplayMode = "default" Then
            Me.pnlFilePicker.Visible = True
            Me.pnlUpload.Visible = False
        ElseIf _DisplayMode = "uploadonly" OrElse _DisplayMode = "uploadandselect" Then
            Me.pnlFilePicker.Visible = False
            Me.pnlUpload.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Only the child controls are written; the control itself emits no wrapping tag.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        Me.EnsureChildControls()

        Me.RenderChildren(output)
    End Sub

    '==========================================================================
    ' methods
    '==========================================================================
    ''' <summary>
    ''' Handles upload of a new file
    ''' </summary>
    ''' <returns>True if upload was preformed, false if there was a problem working with the file. </returns>
    ''' <remarks></remarks>
    Private Function UploadFile() As Boolean
        Dim strFile As String
        Dim objPortalContoller As DotNetNuke.Entities.Portals.PortalController
        Dim TargetDirectory As String
        Dim TargetFileName As String
        Dim TargetFilePath As String

        Try

            strFile = ctrlFile.PostedFile.FileName.Trim

            '; If no file was selected, return
            If strFile.Length <= 0 Or ctrlFile.PostedFile.ContentLength <= 0 Then
                ' These fields survive a postback only through ViewState. They are restored here
                ' before returning, as on the saving path below. Nothing was uploaded, so the click
                ' handler shows no success message and keeps the upload panel open.
                _PortalUploadDirectoryMapped = CStr(Me.ViewState("PortalUploadDirectoryMapped"))
                _PortalUploadDirectory = CStr(Me.ViewState("PortalUploadDirectory"))
                _PortalId = CInt(Me.ViewState("PortalId"))
                _HostSpace = CInt(Me.ViewState("HostSpace"))
                Return False
            End If

            '; Test for valid extensions; 
            '           First check if the host settings has defined any
            '           Second check if the control has defined any filters
            '           Third check whether current filename matches rules
            '           Fourth check whether we are running in standalone mode (filters ignored and accepted are all defined extensions) 
            '; NOTE!!! - Since MS has decided to change the extension value in ContentType attribute to be provided by the browser 
            '   (which is same as nonexistant for all browsers), the checking of content/mime type is almost useless - the attribute
            '   provided by the browser can be easily spoofed. Test them rather in some custom way(if possible) on the server side.
            '   OR TEST THEM BEFORE PERFORMING FILESAVE and rename the file to something like .temp or .tmp etc. which are not dangerous.
            '   NOTE - even this disguising of file extension so it can not be recognized by browser provided extension list is risky
            '; A way to go is to check the file after upload - read it binary for the begining signature/values, and if it is a recognized threat,
            '   then remove it. BUT it is still risky and not reliable at 100%

            If Not ValidFile(strFile) Then
                lblMessage.Text = "<br />File: '" + HttpUtility.HtmlEncode(strFile) + "' is not an allowed file type"
                lblMessage.Visible = True
                Return False
            End If

            '; So far so good, file is allowed, check if there is enough space on the user/portal in order to save it
            _PortalId = CInt(Me.ViewState("PortalId"))
            _HostSpace = CInt(Me.ViewState("HostSpace"))

            objPortalContoller = New DotNetNuke.Entities.Portals.PortalController
            '; Set hostspace and portalspace to "1 = 1" in order to force accept - for debug purposes only
            If (((objPortalContoller.GetPortalSpaceUsedBytes(_PortalId) + ctrlFile.PostedFile.ContentLength) / (1024 * 1024)) <= _HostSpace) Or _HostSpace = 0 Then
                '; Either we are not having any host space restriction, or the upload does not exceed the limits
                lblMessage.Text = ""
                lblMessage.Visible = False
                ' CreateDirectory builds its paths from these two fields, so they must be restored
                ' before it is called.
                _PortalUploadDirectoryMapped = CStr(Me.ViewState("PortalUploadDirectoryMapped"))
                _PortalUploadDirectory = CStr(Me.ViewState("PortalUploadDirectory"))

                '; So far the file is OK => Try creating the directory (if not already created 
                TargetDirectory = CreateDirectory(True)

                '; Everything's OK, check if directory exists
                If TargetDirectory Is Nothing Then
                    '; No, it does not exist and it could not be created -> read error; error writing
                    lblMessage.Text = "<br />Unable to create directory '" & TargetDirectory & "' File was not uploaded"
                    lblMessage.Visible = True
                    Return False
                End If

                '; If the file exists, final decision is made in GenerateFileName
                '; If option Overwrite = false, then GenerateFileName will check for existence and generate incrementing filenames in case it exists
                Try
                    '; If file exists (and Overwrite = false) new name (like filename1.ext) will be generated
                    TargetFilePath = GenerateFileName(strFile, TargetDirectory)
                    ' The saved name may differ from the posted one, because GenerateFileName
                    ' applies the naming pattern and the numbering for existing files.
                    ctrlFile.PostedFile.SaveAs(TargetFilePath)
                    TargetFileName = System.IO.Path.GetFileName(TargetFilePath)
                    Me.ViewState("LastFileName_Display") = TargetFileName
                    ' The stored value is the portal URL plus the final name. This is the same
                    ' form as the list item values built in BindControl, so SelectedItems reports
                    ' an uploaded file the same way as a picked one.
                    Me.ViewState("LastFileName_Value") = Me.CreateDirectory(False) & TargetFileName
                    '; Force event then 
                    RaiseEvent UploadComplete(New System.IO.FileInfo(TargetFilePath))
                    Return True
                Catch ex As Exception
                    lblMessage.Text = "<br />An error occurred while trying to save the file. The file has not been saved. Error: '" & HttpUtility.HtmlEncode(ex.Message) & "'"
                    lblMessage.Visible = True
                    Return False
                End Try
            Else
                lblMessage.Text = "<br />File: '" + HttpUtility.HtmlEncode(strFile) + "' does not fit in the host space. The file has not been saved."
                lblMessage.Visible = True
                Return False
            End If

        Catch ex As Exception
            lblMessage.Text = "<br />An error occurred in UploadFile(). The file has not been saved. Error: '" & HttpUtility.HtmlEncode(ex.Message) & "'"
            lblMessage.Visible = True
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the full target path. TargetDirectory is a mapped Windows path, and a backslash is
    ''' added when it is missing. With no pattern the posted name is kept, and GetFileName drops any
    ''' client-side path the browser sent with it.
    ''' </summary>
    Private Function GenerateFileName(ByVal [file] As String, ByVal TargetDirectory As String) As String
        Dim FileNameOnly As String
        Dim FileExtOnly As String
        Dim NewFileName As String
        Dim NewFilePath As String
        Dim NameMidPart As String
        Dim i As Integer

        FileNameOnly = System.IO.Path.GetFileNameWithoutExtension([file])
        FileExtOnly = System.IO.Path.GetExtension([file])
        NewFileName = ""

        If _NamingPattern Is Nothing Then _NamingPattern = ""

        If _NamingPattern.Length > 0 Then
            ' Each placeholder is replaced wherever it occurs. The extension placeholder gets the
            ' extension without its dot, so a pattern that leaves out the placeholder, or the dot
            ' before it, yields a name with no extension. For example,
            ' "{FileUpload_FileName}_copy.{FileUpload_FileExt}" turns "sample.txt" into
            ' "sample_copy.txt".
            NameMidPart = _NamingPattern.Replace(PLACEHOLDER_FILENAME, FileNameOnly)
            NameMidPart = NameMidPart.Replace(PLACEHOLDER_FILEEXT, FileExtOnly.TrimStart("."c))
            NameMidPart = NameMidPart.Replace(PLACEHOLDER_DATE, Date.Now.ToString("yyyyMMdd"))
            NameMidPart = NameMidPart.Replace(PLACEHOLDER_TIME, Date.Now.ToString("hhmmss"))
            NewFileName = NameMidPart
        Else
            NewFileName = System.IO.Path.GetFileName([file]) 'output filename is input filename
        End If
        ' Without Overwrite, a number is appended to the name stem until no file with that name
        ' exists. With "report.pdf" and "report1.pdf" present, the result is "report2.pdf". The
        ' counter is always appended to the original stem, not to the previous attempt.
        If Not _Overwrite Then      '; Overwriting is not allowed
            NewFilePath = CStr(IIf(TargetDirectory.EndsWith("\"), TargetDirectory, TargetDirectory & "\") & NewFileName)
            Dim objFile As System.IO.FileInfo = New System.IO.FileInfo(NewFilePath)
            Dim newname As String = System.IO.Path.GetFileNameWithoutExtension(NewFilePath)
            While System.IO.File.Exists(NewFilePath)
                i += 1
                NameMidPart = newname & i.ToString & objFile.Extension
                NewFilePath = CStr(IIf(TargetDirectory.EndsWith("\"), TargetDirectory, TargetDirectory & "\") & NameMidPart)
            End While
            Return NewFilePath
        Else
            NewFilePath = CStr(IIf(TargetDirectory.EndsWith("\"), TargetDirectory, TargetDirectory & "\") & NewFileName)
            Return NewFilePath
        End If
    End Function

    ''' <summary>
    ''' Tests if the file provided as string matches the
    '''  a) control extensions list
    '''      a1) if standalone, test filters against host list
    '''      a2) if control, test filters against control settings
    '''  b) host list OR if standalone - first extension in host list
    ''' </summary>
    ''' <param name="file"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidFile(ByVal [file] As String) As Boolean
        Dim FileExtension As String
        Dim ControlExtensions As String
        Dim ValidFilterExtensions() As String
        Dim ValidHostExtensions() As String

        If ([file] Is Nothing) Or [file] Is "" Then Return False

        ' Only the extension is tested. It is lower-cased and stripped of its dot, so "Photo.JPG"
        ' is tested as "jpg". A name without an extension is tested as an empty string.
        FileExtension = System.IO.Path.GetExtension([file])
        If FileExtension Is Nothing Then FileExtension = ""
        FileExtension = FileExtension.ToLower.TrimStart(CChar("."))

        ControlExtensions = Me._Extensions
        If ControlExtensions Is Nothing Then ControlExtensions = ""
        _HostFileExtensions = CStr(Me.ViewState.Item("HostFileExtensions"))
        If _HostFileExtensions Is Nothing Then _HostFileExtensions = ""
        If ControlExtensions.Length = 0 Then ControlExtensions = _HostFileExtensions

        '; Return false and exist 
        '   if 
        '       a) the host extensions collection not defined and control is not in Standalone mode OR
        '       b) the host extensions collection is defined, the control extensions not defined and control IS in standalone mode
        If (_HostFileExtensions.Trim.Length = 0) And (_Standalone = False) Then Return False

        ValidHostExtensions = _HostFileExtensions.Split(CChar(","))
        ValidFilterExtensions = ControlExtensions.Split(CChar(","))

        '; Test if the submitted file extension is within supported/allowed extensions
        If ExtensionInList(FileExtension, ValidHostExtensions) OrElse (_Standalone = True) Then
            '; So far, the file extension is allowed - check for any control restrictions
            If ExtensionInList(FileExtension, ValidFilterExtensions) Then
                '; Finally uploaded filetype found in both lists => OK
                Return True
            Else
                If (ValidFilterExtensions.Length = 0) OrElse (ControlExtensions.Length = 0) Then
                    '; Wether control is rendered as or standalone, is not important
                    '   If there are no filters applied into displayed/presented filetypes
                    '   Accept the file
                    Return True
                Else
                    '; Whether control is rendered as or standalone, is not important
                    Return False
                End If
            End If
        Else
            '; The file type is not precent in host file list of allowed types => deny
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns array of valid extensions or NULL if nothing is specified
    ''' Logic for checking the allowed file extensions for control
    '''     - If the control uses default settings (no restriction defined => then the allowed filextensions remain same as host configuration
    '''     - If control restriction is set less restrictive as host - return old settings
    '''     - If control is more restrictive - accept only those from host list that are specified within restrictive control settings (same or less)
    '''     - If the control settings contain only extensions not defined in host list - deny any file upload (return null)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetListOfValidExtensions() As String()
        ' Returns the control extensions that also occur in the host list, trimmed and
        ' lower-cased, in the control's order; entries are matched case-insensitively. For
        ' example, host "jpg,png,pdf" and control "PNG,gif,jpg" give {"png","jpg"}. An empty
        ' control list stands for the host list; one with no host match gives Nothing, and the
        ' file list then stays empty.
        Dim ControlExtensions As String
        Dim ValidControlExtensions() As String
        Dim ValidHostExtensions() As String
        Dim result As System.Text.StringBuilder
        Dim i, j As Integer

        ControlExtensions = _Extensions
        If ControlExtensions Is Nothing Then ControlExtensions = ""
        _HostFileExtensions = CStr(Me.ViewState.Item("HostFileExtensions"))
        If _HostFileExtensions Is Nothing Then _HostFileExtensions = ""
        If ControlExtensions.Length = 0 Then ControlExtensions = _HostFileExtensions

        '; return if the host list empty
        If _HostFileExtensions.Trim.Length = 0 And Me._Standalone = False Then Return Nothing

        ValidHostExtensions = _HostFileExtensions.Split(CChar(","))
        ValidControlExtensions = ControlExtensions.Split(CChar(","))
        result = New System.Text.StringBuilder

        For i = 0 To ValidControlExtensions.Length - 1
            If Not (ValidControlExtensions(i) Is Nothing) AndAlso ValidControlExtensions(i).Length > 0 Then
                For j = 0 To ValidHostExtensions.Length - 1
                    If Not (ValidHostExtensions(j) Is Nothing) AndAlso ValidHostExtensions(j).Length > 0 Then
                        If ValidControlExtensions(i).Trim.ToLower = ValidHostExtensions(j).Trim.ToLower Then
                            'Found match - add = keep sync of arrays
                            If result.Length > 0 Then result.Append(",")
                            result.Append(ValidControlExtensions(i).Trim.ToLower)
                            ' Exit For stops at the first host match, so one control entry adds at
                            ' most one item. A control entry listed twice is still added twice.
                            Exit For
                        End If
                    End If
                Next
            End If
        Next

        If result.Length > 0 Then
            Return result.ToString.Split(CChar(","))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Checks if the extension value provided by first parameter is in list defined by string array on second place.
    ''' </summary>
    ''' <param name="ext"></param>
    ''' <param name="ExtensionList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExtensionInList(ByVal ext As String, ByVal ExtensionList() As String) As Boolean
        ' Returns False for Nothing or an empty array. An empty string entry, such as the one
        ' produced by splitting an empty setting, matches a file without an extension.
        Dim i As Integer
        If ExtensionList Is Nothing OrElse ExtensionList.Length = 0 Then
            Return False
        Else
            For i = 0 To ExtensionList.Length - 1
                If ext = ExtensionList(i) Then Return True
            Next
            Return False
        End If
    End Function

    Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        '; Do the following only if file is allowed AND ready to be uploaded into the control - all checks are done in UploadFile
        If UploadFile() Then
            If Me._DisplayMode = "default" OrElse Me._DisplayMode = "listonly" Then
                If Me._UploadOnce = True Then
                    '; Must return back file listing control w/o add new link
                    ctrlFile.Visible = False
                    btnUpload.Visible = False
                    btnAddNew.Visible = False
                End If
                BindControl()
            Else
                '; Display mode = "uploadonly" OR "uploadandselect" - BOTH
                If Me._UploadOnce = True Then
                    '; Must return back file listing control w/o add new link
                    ctrlFile.Visible = False
                    btnUpload.Visible = False
                End If
                lblMessage.Text = _UploadSuccessMsg
                lblMessage.Visible = True
                Me.BindControl()
            End If

        Else
            ' On failure the upload panel is shown again, so the input and the error message stay
            ' visible.
            pnlUpload.Visible = True
            lblMessage.Visible = True
        End If
        Return
    End Sub

    ''' <summary>
    ''' Performs data binding to the list refreshing file listing
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BindControl()
        Me.EnsureChildControls()

        Dim MappedDir As String
        Dim PortalDir As String
        Dim files As ArrayList
        Dim listfilename As String
        Dim listfilevalue As String

        ' CreateDirectory creates the folder when it is missing. Both calls use the same portal
        ' fields, so the mapped path and the URL point to the same folder. If creation fails,
        ' MappedDir is Nothing, Directory.Exists returns false, and the list is empty.
        MappedDir = CreateDirectory(True)
        PortalDir = CreateDirectory(False)

        files = GetFileList(MappedDir)

        ' Clear the list control
        ddlInternalFiles.Items.Clear()

        For Each file As String In files
            listfilename = System.IO.Path.GetFileName(file)
            listfilevalue = PortalDir & listfilename
            ddlInternalFiles.Items.Add(New ListItem(listfilename, listfilevalue))
        Next

        ' The placeholder entry has an empty value, which SelectedItems skips, so choosing it
        ' reports no selection.
        If _IncludeNoneSelected Then
            ddlInternalFiles.Items.Insert(0, New ListItem(NoneSelectedText, ""))
        End If

        ' Rebinding drops any earlier selection, including after an upload.
        _SelectedFileName = ""
        _SelectedFilePath = ""
    End Sub

    ''' <summary>
    ''' Returns a list of filenames if any and are found and in portal path
    ''' </summary>
    ''' <param name="Directory">Mapped location (physical) of the portal directory</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFileList(ByVal Directory As String) As ArrayList
        Dim arrFiles As New ArrayList
        Dim extensions() As String

        ' A missing directory gives an empty list rather than an error.
        If Not System.IO.Directory.Exists(Directory) Then Return arrFiles

        '; Array of valid extensions - return if null
        extensions = GetListOfValidExtensions()
        If extensions Is Nothing Then Return arrFiles

        Dim i, j As Integer
        Dim files() As String

        ' Files are collected one extension at a time, so the list is grouped by extension in the
        ' filtered-list order rather than sorted by name. Subfolders are not searched.
        For i = 0 To extensions.Length - 1
            files = System.IO.Directory.GetFiles(Directory, "*." & extensions(i))
            If Not (files Is Nothing) AndAlso files.Length > 0 Then
                For j = 0 To files.Length - 1
                    arrFiles.Add(files(j))
                Next
            End If
        Next

        Return arrFiles
    End Function

    ''' <summary>
    ''' Checks if the directory based on portal settings and upload directory value specified in control.
    ''' Creates the full path to directory if does not exist.
    ''' </summary>
    ''' <returns>Returns the URL to the target directory, or the mapped path if bMapped is set.</returns>
    ''' <remarks></remarks>
    Private Function CreateDirectory(Optional ByVal bMapped As Boolean = False) As String
        ' Combines the portal home directory with UploadDirectory, once as a mapped path and once
        ' as a URL. A leading slash on UploadDirectory is dropped so that it is appended to the
        ' home directory instead of replacing it. For example, home "/Portals/0/" and
        ' UploadDirectory "/docs/img" give "/Portals/0/docs/img/".
        Dim DirURL As String
        Dim DirMapped As String
        Dim newPath As String
        Dim newPathMapped As String

        DirMapped = _PortalUploadDirectoryMapped
        DirURL = _PortalUploadDirectory

        If (_UploadDirectory.Length > 0) Then
            If Not DirMapped.EndsWith("\") Then DirMapped &= "\"
            If Not DirURL.EndsWith("/") Then DirURL &= "/"

            newPathMapped = _UploadDirectory.Replace("/", "\")
            If newPathMapped.StartsWith("\") Then newPathMapped = newPathMapped.Substring(1)
            DirMapped &= newPathMapped

            newPath = _UploadDirectory
            If newPath.StartsWith("/") Then newPath = newPath.Substring(1)
            DirURL &= newPath
        End If

        ' The folder is created even when only the URL is requested. Nothing is returned when
        ' creation fails, and callers test for it.
        If Not System.IO.Directory.Exists(DirMapped) Then
            Try
                System.IO.Directory.CreateDirectory(DirMapped)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        ' Both results always end with a separator, so callers can append a file name directly.
        If Not bMapped Then
            If DirURL.EndsWith("/") Then
                Return DirURL
            Else
                Return DirURL & "/"
            End If
        Else
            If DirMapped.EndsWith("\") Then
                Return DirMapped
            Else
                Return DirMapped & "\"
            End If
        End If
    End Function

    '==========================================================================
    ' IFormControl implementation (interface)
    '==========================================================================
    Public Sub InitFormControl(ByVal XModId As Integer, ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase) Implements ObneVio.XMod.Extensibility.IFormControl.InitFormControl
        ' Fields are lost between requests, so every setting is also written to ViewState. The
        ' upload, validation and list code read these values back from there on postback.
        Me._PortalUploadDirectory = pmc.PortalSettings.HomeDirectory
        Me.ViewState("PortalUploadDirectory") = _PortalUploadDirectory

        _PortalUploadDirectoryMapped = pmc.Server.MapPath(_PortalUploadDirectory)
        Me.ViewState("PortalUploadDirectoryMapped") = _PortalUploadDirectoryMapped

        _PortalId = pmc.PortalId
        Me.ViewState("PortalId") = _PortalId

        _HostSpace = pmc.PortalSettings.HostSpace
        Me.ViewState("HostSpace") = _HostSpace

        _HostFileExtensions = CStr(pmc.PortalSettings.HostSettings.Item("FileExtensions"))
        If _HostFileExtensions Is Nothing Then _HostFileExtensions = ""
        ' Spaces are removed so that the comma-split entries match extensions exactly.
        _HostFileExtensions = _HostFileExtensions.Replace(" ", "")
        Me.ViewState("HostFileExtensions") = _HostFileExtensions

        ' Binding needs the portal directory and host extensions set above, so this call must stay
        ' last.
        BindControl()
    End Sub

    Public Sub AfterFormSave(ByVal XModId As Integer, ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase) Implements ObneVio.XMod.Extensibility.IFormControl.AfterFormSave
    End Sub

    Public Sub BeforeFormSave(ByVal XModId As Integer, ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase) Implements ObneVio.XMod.Extensibility.IFormControl.BeforeFormSave
    End Sub

    Public Sub FormCancel(ByVal XModId As Integer, ByVal pmc As DotNetNuke.Entities.Modules.PortalModuleBase) Implements ObneVio.XMod.Extensibility.IFormControl.FormCancel
    End Sub

    Public Property SelectedItems() As System.Collections.ArrayList Implements ObneVio.XMod.Extensibility.IFormControl.SelectedItems
        Get
            Dim result As New ArrayList
            ' In uploadandselect mode the last uploaded file, kept in ViewState, is the selection.
            If Not (ddlInternalFiles Is Nothing) AndAlso _DisplayMode <> "uploadandselect" Then
                For Each item As ListItem In ddlInternalFiles.Items
                    ' Only selected items with a non-empty value count, which leaves out the "none
                    ' selected" entry.
                    If item.Selected AndAlso item.Value.Length > 0 Then
                        Dim fcItem As New ObneVio.XMod.Extensibility.FormControlListItem
                        fcItem.ItemText = item.Text
                        fcItem.ItemValue = item.Value
                        result.Add(fcItem)
                    End If
                Next
            ElseIf _DisplayMode = "uploadandselect" AndAlso Not (Me.ViewState("LastFileName_Display") Is Nothing) Then
                Dim item As New ObneVio.XMod.Extensibility.FormControlListItem
                item.ItemText = CStr(Me.ViewState("LastFileName_Display"))
                item.ItemValue = CStr(Me.ViewState("LastFileName_Value"))
                result.Add(item)
            End If

            Return result
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            ' In uploadandselect mode the value is kept in ViewState; otherwise the list selection
            ' is set to it. A value that is not in the list, or a list not yet created, throws and
            ' is ignored. With several items the last one wins.
            For Each item As ObneVio.XMod.Extensibility.FormControlListItem In Value
                If _DisplayMode = "uploadandselect" Then
                    Me.ViewState("LastFileName_Display") = item.ItemText
                    Me.ViewState("LastFileName_Value") = item.ItemValue
                Else
                    Try
                        ddlInternalFiles.SelectedValue = item.ItemValue
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Set
    End Property

    Private Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        ' Only opens the upload panel; the picker stays visible.
        pnlUpload.Visible = True
    End Sub

End Class
