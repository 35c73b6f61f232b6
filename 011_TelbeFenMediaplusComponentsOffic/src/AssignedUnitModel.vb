' Base for the assigned-unit managers: ShowApplication and HideApplication each read Type and
' choose between the application window and the HTML container, while each subclass must supply
' Guid.
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend MustInherit Class AssignedUnitModel

    Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    Public MustOverride Overrides ReadOnly Property Guid() As Guid

    ''' <summary>
    ''' Permet de montrer l'application (affichage code HTML)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ShowApplication()
        ' Type returns Interactive unless a subclass overrides it, so by default the application
        ' window is shown; Html sends the call to the HTML container instead.
        If Me.Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
        Else
            My.Component.ApplicationManager.ShowHtmlContainer()
        End If
    End Sub

    ''' <summary>
    ''' Permet de cacher l'application (Interactive)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub HideApplication()
        ' Uses the same test as ShowApplication, so a unit hides the same surface it showed.
        If Me.Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
        Else
            My.Component.ApplicationManager.HideHtmlContainer()
        End If
    End Sub

    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property

End Class
