' Stand-in for the portal host program that loads the module. Only the members that the control
' uses are here; the portal's settings come from the site's web.config appSettings.
Imports System.Web
Imports System.Web.Configuration

Namespace DotNetNuke.Entities.Modules

    ''' <summary>The module control of a portal page; it must sit in the page for Server to work.</summary>
    Public Class PortalModuleBase
        Inherits System.Web.UI.UserControl

        Public ReadOnly Property PortalId() As Integer = 0

        Public ReadOnly Property PortalSettings() As DotNetNuke.Entities.Portals.PortalSettings
            Get
                Return New DotNetNuke.Entities.Portals.PortalSettings(PortalId)
            End Get
        End Property
    End Class

End Namespace

Namespace DotNetNuke.Entities.Portals

    Public Class PortalSettings
        ''' <summary>The portal's home as a URL: the application path, then Portals/id/.</summary>
        Public ReadOnly Property HomeDirectory() As String
        ''' <summary>Megabytes the portal may use; 0 means no limit (appSettings "HostSpace").</summary>
        Public ReadOnly Property HostSpace() As Integer
        ''' <summary>Host settings; "FileExtensions" is the host's comma list of allowed extensions.</summary>
        Public ReadOnly Property HostSettings() As New Hashtable

        Public Sub New(ByVal portalId As Integer)
            HomeDirectory = VirtualPathUtility.AppendTrailingSlash(HttpRuntime.AppDomainAppVirtualPath) & "Portals/" & portalId & "/"
            HostSpace = CInt(Val(WebConfigurationManager.AppSettings("HostSpace")))
            HostSettings("FileExtensions") = WebConfigurationManager.AppSettings("FileExtensions")
        End Sub
    End Class

    Public Class PortalController
        ''' <summary>The sum of the sizes of the files under the portal's home folder.</summary>
        Public Function GetPortalSpaceUsedBytes(ByVal portalId As Integer) As Long
            Dim home As String = HttpContext.Current.Server.MapPath(New PortalSettings(portalId).HomeDirectory)
            Dim total As Long = 0
            If IO.Directory.Exists(home) Then
                For Each file As String In IO.Directory.GetFiles(home, "*", IO.SearchOption.AllDirectories)
                    total += New IO.FileInfo(file).Length
                Next
            End If
            Return total
        End Function
    End Class

End Namespace
