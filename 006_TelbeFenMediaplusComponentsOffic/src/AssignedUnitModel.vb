' Base class for assigned units that sends show and hide requests either to the Word application
' window or to an HTML container, depending on the unit's Type.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports OfficeInterop = Microsoft.Office.Interop
Imports Word = Microsoft.Office.Interop.Word
Imports TelbeFen.Common.Exceptions

Friend MustInherit Class AssignedUnitModel : Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' The Guid that identifies your application component
    ''' </summary>
    Public MustOverride Overrides ReadOnly Property Guid As Guid
    Public Overrides Sub ShowApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
        Else
            My.Component.ApplicationManager.ShowHtmlContainer()
        End If
    End Sub
    Public Overrides Sub HideApplication()
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
        Else
            My.Component.ApplicationManager.HideHtmlContainer()
        End If
    End Sub
    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' Defaults to Interactive, so a derived class that doesn't override it shows and hides the
    ''' application itself. Overriding it with Html switches both calls to the container.
    ''' </summary>
    Public Overridable ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property

End Class
