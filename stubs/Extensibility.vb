' Stand-in for the extensibility types of the form host program, which loads form controls and
' hands these types in. Only the members that the control uses are here.
Imports DotNetNuke.Entities.Modules

Namespace ObneVio.XMod.Extensibility

    ''' <summary>A control that a form host puts into a form and reads on Save.</summary>
    Public Interface IFormControl
        Sub InitFormControl(ByVal XModId As Integer, ByVal pmc As PortalModuleBase)
        Sub BeforeFormSave(ByVal XModId As Integer, ByVal pmc As PortalModuleBase)
        Sub AfterFormSave(ByVal XModId As Integer, ByVal pmc As PortalModuleBase)
        Sub FormCancel(ByVal XModId As Integer, ByVal pmc As PortalModuleBase)
        Property SelectedItems() As ArrayList
    End Interface

    ''' <summary>One value of a form control, as the form host stores it.</summary>
    Public Class FormControlListItem
        Public Property ItemText() As String
        Public Property ItemValue() As String
    End Class

End Namespace
