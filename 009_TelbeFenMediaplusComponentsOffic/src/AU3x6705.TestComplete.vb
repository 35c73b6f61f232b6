' Tears the exercise down after grading. It runs the shared completion checks, then puts back the
' document settings and Word settings held in userParameters. Next it closes the working file and
' other files, closes files in the working and exchange folders, and runs the final tasks. Any
' step returning a state other than Ok stops the sequence and that state is returned, so every
' later restore is skipped. Only when every checked step succeeds does it return the base class
' result.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.TraceHelp

Partial Class AU3x6705 : Inherits AssignedUnitModel

    Public Overloads Overrides Function TestComplete() As ReadyState
        '    - Cette méthode est facultative et peut donc ne pas être redéﬁnie 
        '    - C'est ici que seront ajouté par exemple 
        '       -> la desincription automtique d'un modele de la corbeille
        '       -> la fermeture de fichiers non refermables auparavant par exemple de 
        '            fichiers ouverts automatiquement par le reglage de plus on moins on 
        '            pourrait ajouter le commentaire "

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim returnedState As ReadyState

            returnedState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A state other than Ok aborts. When that state is None, the folders are still closed
            ' first, and a failure while closing them is returned instead of the None state.
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If returnedState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Return closeState
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnedState
            End If

            ' Restores what Init saved into userParameters with SaveParamDocument, before
            ' CloseWorkingFile runs. The states of these two calls are not checked.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            returnedState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnedState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnedState
            End If

            ' The Word user settings captured by SaveUserParameters in PreInit are put back only
            ' after CloseOtherFiles returned Ok.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            returnedState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If returnedState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnedState
            End If

            returnedState = My.Component.TestComplete.FinalTasks(Resources)
            If returnedState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnedState
            End If

        Catch exWindowsException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            ' Other exceptions are wrapped with this unit's TestComplete error number and logged
            ' before being thrown. A WindowsApplicationException passes through unchanged in the
            ' handler above.
            Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_TestComplete_Error
            Trace.TraceError("Error : " & wrappedException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wrappedException

        End Try


        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every checked step returned Ok.
        Return MyBase.TestComplete
    End Function

End Class
