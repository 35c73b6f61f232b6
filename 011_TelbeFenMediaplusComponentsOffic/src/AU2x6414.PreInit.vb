' Checks that PowerPoint can be driven and saves the user's application settings before the unit
' starts. PreInit stops at the first non-Ok ReadyState from the installation check, the
' open-dialog check or the final tasks, and otherwise returns the base result. The settings land
' in userParameters, the field Init later passes to SaveParamPresentation and TestComplete uses to
' put the user's settings back.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My
Imports System

Partial Friend Class AU2x6414
    Inherits AssignedUnitModel

#Region "Propriétes"

    'Variables contenant les paramétres utilisateurs pour le powerpoint actif
    Private userParameters As Tools.UserParameters

#End Region

#Region "Methods"

    ''' <summary>
    ''' Order matters: the installation and dialog checks run before CommonTasks touches the
    ''' application, and userParameters is filled before FinalTasks, so it is already set even when
    ''' FinalTasks returns a non-Ok state.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'vérifie si l'application est installée, si une boîte de dialogue reste ouverte
            Dim myReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If

            ' The ReadyState of CommonTasks is not checked here, so its failures surface only as
            ' exceptions.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'sauvegarde les parametres utilisateur de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            myReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw

        Catch ex As Exception

            ' Unexpected exceptions are wrapped with AU2x6414_PreInit_Error and traced before
            ' being thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_PreInit_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

            'Génère une nouvelle exception
            Throw myException

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function

#End Region

End Class
