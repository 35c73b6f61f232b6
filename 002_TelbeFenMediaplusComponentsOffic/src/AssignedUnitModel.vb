Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Base for this component's assigned units. Each subclass must supply its Guid, and Type
''' decides where show and hide calls go.
''' </summary>
Friend MustInherit Class AssignedUnitModel
	Inherits V1.AssignedUnit.Manager

#Region "Enumeration"

       Public Enum enuAuType

           ''' <summary>
           ''' Type d'AU pour un traitement intéractif : Enseignant / Parcours corrigé / Sommaire / Annexe / Parcours
           ''' </summary>
           Interactive = 1
           Html = 2

       End Enum

#End Region

#Region "Properties"

       ' Identifier précisément les AU
       Public MustOverride Overloads Overrides ReadOnly Property Guid() As System.Guid

       ''' <summary>
       ''' Interactive by default. A subclass overrides this with Html to use the HTML container.
       ''' </summary>
       Public Overridable ReadOnly Property Type() As enuAuType
           Get
               Return enuAuType.Interactive
           End Get
       End Property

#End Region

#Region "AssignedUnit.Manager"

       Public Overrides Sub ShowApplication()

           ' Si c'est de type Interactive
           If (Me.Type = enuAuType.Interactive) Then
               My.Component.ApplicationManager.ShowApplication()
           Else
               My.Component.ApplicationManager.ShowHtmlContainer()
           End If

       End Sub

       Public Overrides Sub HideApplication()

           ' Si c'est de type Interactive
           If (Me.Type = enuAuType.Interactive) Then
               My.Component.ApplicationManager.HideApplication()
           Else
               My.Component.ApplicationManager.HideHtmlContainer()
           End If

       End Sub

#End Region

   End Class
