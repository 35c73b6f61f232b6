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

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Every check must be Ok before Test scores the work. A missing or inactive file, removed
    ''' tags, or fewer than 5 slides returns that state and nothing is scored.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' This uses the same exception pattern as the other phases, wrapping with
        ' AU2x6414_PreTest_Error.
        Try

            ' Les taches communes sont stockées dans la class commontasks
            ' PreTest.CommonTasks contient les taches à réaliser avant le pretest
            Dim myReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If


            'Ramener powerpoint au premier plan, sinon dans la vérification du présentation active ça marche pas
            My.Component.ApplicationManager.Activate(False)

            ' Appel de la méthode de récupération de l'objet représentant le document
            myReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Paths, myPresentation, Resources.GetStringValue("File_DestinationName_1"))
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If


            'Vérifier si la présentation active est bien celle de l'utilisateur
            myReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, myPresentation)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'Vérifier si originaltag a été effacé
            myReadyState = My.Component.PreTest.TagOk(Me.Resources, myPresentation)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            'Vérifier si qu'il a au moin 5 diapo dans la présentation
            myReadyState = My.Component.PreTest.SlidesOk(Me.Resources, myPresentation, 5)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' Checks slide 3 for the shape tagged "JALRALOR2". Test looks up the same tag on the
            ' same slide, so both calls must keep the same slide and tag. The object name comes
            ' from Var_ObjectName3.
            myReadyState = My.Component.PreTest.ObjectDeletedOrAdded(Me.Resources, myPresentation, 3, "JALRALOR2", True, 1, _
                                                                     Me.Resources.GetBaseStringValue("Var_ObjectName3"))
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' PreTest.FinalTasks contient les taches à rélaliser à la fin du pretest
            myReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As Exception

            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_PreTest_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

            'Génère une nouvelle exception
            Throw myException

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#End Region

End Class
