' Routes show and hide requests for an assigned unit to either the interactive application or the
' HTML container, chosen by Type; subclasses supply Guid and may override Type.
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports TelbeFen.Common.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint

Friend MustInherit Class AssignedUnitModel
	Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

	Public Enum enuAuType As Integer
		Interactive = 1
		Html = 2
	End Enum

	Public Overrides Sub ShowApplication()
		' Any Type other than Interactive, including Html, takes the HTML container branch.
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
	''' Defaults to Interactive; an override returning Html redirects both show and hide.
	''' </summary>
	Public Overridable ReadOnly Property Type() As enuAuType
		Get
			Return enuAuType.Interactive
		End Get
	End Property

	Public MustOverride Overrides ReadOnly Property Guid() As System.Guid

End Class
