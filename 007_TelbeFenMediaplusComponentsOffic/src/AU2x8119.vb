' Declares the shared state and identity of the AU2x8119 assigned unit, whose lifecycle phases are
' in the other partial file. userParameters is saved in PreInit and restored in TestComplete,
' presentation is opened in Init and cleared in TestComplete, and the two name fields, set in
' InitComplete, let CheckPreviewMode match window captions.
Imports System
Imports Microsoft.VisualBasic
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Classes.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Partial Friend Class AU2x8119
    Inherits AssignedUnitModel


#Region "Constructeur"

    ''' <summary>
    ''' Constructeur par defaut
    ''' </summary>
    Public Sub New()
        presentation = Nothing
    End Sub

#End Region

#Region "Membres Privés"

    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
    Private presentationInitName As String
    ''' <summary>
    ''' Name with ".pptx" removed, so a window caption that omits the extension still matches in
    ''' CheckPreviewMode.
    ''' </summary>
    Private presentationInitNameWithoutExt As String
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation

#End Region

#Region "Membres Publics"

    Public Overrides ReadOnly Property [Guid]() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Chemins du composant.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            ' Casts the inherited pioPaths field back to the Powerpoint Paths type that the phase
            ' methods index with Resources.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Enumération des exceptions.
    ''' </summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One code per phase plus CheckPreviewMode, set on the new WindowsApplicationException
        ''' only when some other exception type is wrapped.
        ''' </summary>
        AU2x8119_preinit_error = &H47142D6
        AU2x8119_init_error = &H47142D7
        AU2x8119_initcomplete_error = &H47142D8
        AU2x8119_pretest_error = &H47142D9
        AU2x8119_test_error = &H47142DA
        AU2x8119_testcomplete_error = &H47142DB
        AU2x8119_checkpreviewmode_error = &H47142DC
    End Enum

#End Region


End Class
