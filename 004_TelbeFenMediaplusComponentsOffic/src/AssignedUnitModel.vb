' Base for an assigned-unit manager that turns show and hide requests into ApplicationManager
' calls chosen by Type. Interactive uses the application window, and any other value uses the HTML
' container. Subclasses must provide Guid and may override Type.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

MustInherit Class AssignedUnitModel
    Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

    ''' <summary>
    ''' Guide du développeur page 9 
    ''' </summary>
    Public Overrides MustOverride ReadOnly Property Guid() As System.Guid


    Public Overrides Sub ShowApplication()
        If Me.Type = enuAuType.Interactive Then
            ApplicationManager.ShowApplication()
        Else
            ApplicationManager.ShowHtmlContainer()
        End If
    End Sub


    ''' <summary>
    ''' Doit cacher la fenêtre affichée par ShowApplication
    ''' Guide du développeur page 8 
    ''' </summary>
    Public Overrides Sub HideApplication()
        If Me.Type = enuAuType.Interactive Then
            ApplicationManager.HideApplication()
        Else
            ApplicationManager.HideHtmlContainer()
        End If
    End Sub

    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' Defaults to Interactive. A subclass overrides it with Html to get the HTML container in
    ''' ShowApplication and HideApplication.
    ''' </summary>
    Public Overridable ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property
End Class
