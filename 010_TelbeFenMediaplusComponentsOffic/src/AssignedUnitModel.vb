''' <summary>
''' Base for assigned units that routes show and hide requests to the application manager by unit
''' type: Interactive units act on the application, every other type on the HTML container.
''' Subclasses must supply the Guid.
''' </summary>
Friend MustInherit Class AssignedUnitModel
    Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager
    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    Public MustOverride Overrides ReadOnly Property Guid() As System.Guid

    '**********************************************************************
    ' Summary : 
    ' Hack qui permet de faire réapparaître Excel lorsque l'on revient de la description
    '**********************************************************************
    Public Overrides Sub ShowApplication()
        ' Any value other than Interactive, Html included, takes the HTML container branch.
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

    ''' <summary>
    ''' Defaults to Interactive; overriding it switches both ShowApplication and HideApplication to
    ''' the HTML container.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property

End Class
