' Tears down after a test. It restores the Access settings and user parameters that PreInit saved
' into userParameters, closes the working database and any other open files, then clears the
' working folder. The steps run in that order, and a non-Ok ReadyState from any checked step is
' returned at once. Exceptions are handled as in the other phases, using the testcomplete error
' code.
Imports TelbeFen.Common.Exceptions
Imports VB = Microsoft.VisualBasic

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Partial Friend Class AU1x8501
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel
    ''' <summary>Finalisation de la classe instanciée.</summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "TestComplete")

        Try
            Dim returnValue As AssignedUnit.ReadyState
            ' When CommonTasks returns None, the working folder is still cleaned before returning,
            ' and a cleanup state that is not Ok is returned instead of None. Any other non-Ok
            ' state returns directly with no cleanup.
            returnValue = My.Component.TestComplete.CommonTasks()

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeValue As AssignedUnit.ReadyState
                    closeValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    If closeValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
                        Return closeValue
                    End If
                End If
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            '-- Rétablir les paramètres modifiés.
            '-- Fermer le fichier de travail.
            '-------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '-------------------------------------------------------------------------------
            '-- Ferme les fichiers restants
            '-------------------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Unlike the two calls above, this step's result is checked, so a failure here stops
            ' before user parameters are restored.
            returnValue = My.Component.TestComplete.CloseOtherFiles()

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            '-- Restaure les paramètres utilisateur
            '-- Met a jour le fichier de parametres Mail
            '-------------------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'vide le Working Folder
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            ' The working folder is cleared only after all the closes above have run.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If

            ' derniere modif
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.[GetType]().ToString(), ex)
            ' Other exceptions are wrapped with the testcomplete error code and logged before
            ' being thrown.
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_testcomplete_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
            Throw myException
        End Try

        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "TestComplete")
        ' Reached only when every checked step was Ok; the final state comes from the base
        ' TestComplete.
        Return MyBase.TestComplete()
    End Function
End Class
