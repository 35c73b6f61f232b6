' Scores a Word exercise on the order of the six rows of the first table in a working copy of a
' document. The lifecycle overrides run in the order PreInit, Init, InitComplete, PreTest, Test,
' TestComplete, and they share the open document, the saved user parameters and snapshots of the
' table taken in InitComplete. PreInit empties the working folder and saves user settings, Init
' copies the source file there and opens it, and InitComplete records each row's cell texts along
' with a list sorted by the column-two text. PreTest stops grading unless the document, view,
' bookmarks, table structure and cell values pass the shared checks. Test gives 100 only when the
' rows, read bottom to top, follow that sorted order with each row's pair kept together, and
' TestComplete restores settings and closes the files.
Option Strict On
Option Explicit On
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Each override returns the base implementation's result only after its own steps succeed. When a
''' shared check returns a non-Ok state, that state goes straight back to the caller and the
''' remaining steps of the phase do not run.
''' </summary>
Friend Class AU3x8511
    Inherits AssignedUnitModel

#Region "Champs"

    ''' <summary>
    ''' Error numbers set on the wrapped exception of each phase, so a logged failure shows which
    ''' phase raised it. Exceptions that are already WindowsApplicationException are rethrown and
    ''' keep their own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8511_PreInit_Error = 74521746
        AU3x8511_Init_Error = 74521747
        AU3x8511_InitComplete_Error = 74521748
        AU3x8511_PreTest_Error = 74521749
        AU3x8511_Test_Error = 74521750
        AU3x8511_TestComplete_Error = 74521751
    End Enum

    ''' <summary>
    ''' Captured in PreInit, passed to SaveParamDocument in Init and handed back in TestComplete for
    ''' both restorations, so PreInit must run before Init and TestComplete on the same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and read by InitComplete, PreTest and Test. Test's Finally sets it to Nothing
    ''' on every exit path, including the early failing return.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Column-one and column-two texts of rows 1 to 6 taken right after opening, used by PreTest as
    ''' the reference. Values are appended and never cleared, so each list holds exactly six entries
    ''' only when InitComplete runs once per instance.
    ''' </summary>
    Private initialValuesCol1 As New List(Of String)
    Private initialValuesCol2 As New List(Of String)
    ''' <summary>
    ''' Non-generic SortedList keyed by the initial column-two text, with the same row's column-one
    ''' text as value. It keeps keys in ascending order, and Test compares against that order by
    ''' index.
    ''' </summary>
    Private finalValuesByRow As New SortedList

#End Region
#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member with a typed view of the inherited pioPaths storage. CType throws
    ''' InvalidCastException if a different type was stored there.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region "Functions"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try
                Dim objReadyState As ReadyState

                ' The application check runs first, so on a non-Ok result the working folder is
                ' left untouched and no common tasks or parameter saving take place.
                objReadyState = My.Component.PreInit.IsValidApplication(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                    Return objReadyState
                End If

                ' Emptying the working folder here means the copy made in Init lands in a folder
                ' holding no files from an earlier run.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

                Dim processName As String = Resources.ApplicationProcessName
                'Gestion des tâches communes
                My.Component.PreInit.CommonTasks(processName, Resources)

                'Sauvegarde Parametres Utilisateurs
                userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch objExc As Common.Exceptions.WindowsApplicationException
            ' Framework exceptions are rethrown with a bare Throw, which keeps their number and
            ' stack trace. Only the trace section is closed. Every phase below follows this same
            ' pattern.
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch objExc As Exception
            ' Any other exception is wrapped with this phase's error number and written to the
            ' trace listeners before being thrown, so callers only ever receive
            ' WindowsApplicationException.
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw objException
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")

        Dim objFile As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
                'Copie du fichier source
                Dim objSourceFolders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With _
                     {
                         .SourceFolder = Paths.SourceFilePath,
                         .DestinationFolder = Paths.WorkingFolder(Resources)
                     }

                ' The destination name from File_DestinationName_1 is also used to build the path
                ' opened below and the path PreTest passes to GetDocument, so all three refer to
                ' the same working file.
                objFile = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                objSourceFolders.FileInfosList.Add(objFile)
                ' The copy must come before Documents.Open, which opens the copy in the working
                ' folder rather than the source file.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objSourceFolders)

                'Ouverture du document de cette unité d'apprentissage.
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

                'Activer le document.
                document.Activate()

                '''Gestion de la vue initiale.
                My.Component.Init.ManageInitialView(Paths)

                '''Sauvegarde des paramètres généraux du document.
                My.Component.Init.SaveParamDocument(userParameters)

                '''Gestion des tâches finales.
                My.Component.Init.FinalTasks(Resources, Paths)
        Catch objExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch objExc As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw objException
        Finally
            objFile = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try
            ' Reads rows 1 to 6 of the first table. If the table has fewer rows, Rows.Item throws
            ' and the error surfaces as InitComplete_Error. A cell's Range.Text includes Word's
            ' end-of-cell marker, and because InitComplete, PreTest and Test all read the same
            ' property, their comparisons stay consistent.
            For i As Integer = 1 To 6
                initialValuesCol1.Add(document.Tables(1).Rows.Item(i).Cells(1).Range.Text)
                initialValuesCol2.Add(document.Tables(1).Rows.Item(i).Cells(2).Range.Text)
            Next

            For i As Integer = 1 To 6
                ' SortedList.Add throws ArgumentException on a duplicate key, so two rows with
                ' identical column-two text make InitComplete fail. Example: column-two values B,
                ' D, A, F, C, E become keys A to F at indices 0 to 5, each paired with its own
                ' row's column-one text.
                finalValuesByRow.Add(document.Tables(1).Rows.Item(i).Cells(2).Range.Text, document.Tables(1).Rows.Item(i).Cells(1).Range.Text)
            Next
        Catch objExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch objExc As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw objException
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Fresh lists on every call, so repeated PreTest runs never accumulate values.
        Dim currentValuesCol1 As New List(Of String)
        Dim currentValuesCol2 As New List(Of String)
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        Dim objReadyState As ReadyState

        Try
                'Traitements communs au test.
                objReadyState = My.Component.PreTest.CommonTasks(Resources, False)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'Avoir le focus sur le logiciel à tester.
                My.Component.ApplicationManager.Activate()

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Gestion de l'objet Document
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''
                objReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                '''''''''''''''''''''''''''''''''''''''''
                'Le document est-il bien existant en mémoire ?
                objReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                '''''''''''''''''''''''''''''''''''''''''
                'La forme de l'affichage courante est-elle valide ?
                objReadyState = My.Component.PreTest.ViewIncorrect(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                '''''''''''''''''''''''''''''''''''''''''
                'Le signet est-il présent?
                objReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                '''''''''''''''''''''''''''''''''''''''''
                'La structure de la table est-elle correcte?
                objReadyState = My.Component.PreTest.structureTableOk(Resources, document, 2, 1, 2, 6, 12)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                ' Reads the same cells, in the same row order, as InitComplete, so index i in the
                ' current and initial lists both refer to row i + 1.
                For i As Integer = 1 To 6
                    currentValuesCol1.Add(document.Tables(1).Rows.Item(i).Cells(1).Range.Text)
                    currentValuesCol2.Add(document.Tables(1).Rows.Item(i).Cells(2).Range.Text)
                Next

                ''''''''''''''''''''''''''''''''
                'En colonne 01, les valeurs sont-elles astucieusement intervertis ?
                objReadyState = My.Component.PreTest.valuesTableOk(Resources, initialValuesCol1, currentValuesCol1)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                ''''''''''''''''''''''''''''''''
                'En colonne 02, les valeurs sont-elles astucieusement intervertis ?
                objReadyState = My.Component.PreTest.valuesTableOk(Resources, initialValuesCol2, currentValuesCol2)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                    Return objReadyState
                End If
        Catch objExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch objExc As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw objException
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Each entry is (column-two text, column-one text), the same key/value orientation as
        ' finalValuesByRow, so keys and values can be compared position by position.
        Dim valuesByOrder As New List(Of KeyValuePair(Of String, String))
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' Result is replaced before the Try, so the caller's reference always points to a new
        ' object, even when reading the table later throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            For i As Integer = 1 To 6
                valuesByOrder.Add(New KeyValuePair(Of String, String)(document.Tables(1).Rows.Item(i).Cells(2).Range.Text,
                                  document.Tables(1).Rows.Item(i).Cells(1).Range.Text))
            Next
            ' Reversing puts row 6 at index 0, so the loop below requires the table read bottom to
            ' top to be in ascending key order. With keys A to F, the rows must read F, E, D, C,
            ' B, A from the top, each still beside its original column-one text.
            valuesByOrder.Reverse()

            For i As Integer = 0 To 5
                ' Or evaluates both sides. A position fails either when its column-two text is the
                ' wrong key for that rank or when its column-one text has been separated from its
                ' original partner.
                If (valuesByOrder(i).Key <> finalValuesByRow.GetKey(i).ToString() Or
                   valuesByOrder(i).Value <> finalValuesByRow.GetByIndex(i).ToString()) Then
                    ' A wrong answer still returns Ok. The ready state only reports that grading
                    ' finished, while Score and Message carry the outcome. The Finally block still
                    ' runs and clears the document.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Full marks are given only after all six positions have matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch objExc As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw objException
        Finally
            ' Runs on success, on the early failing return and on exceptions, so Test releases the
            ' document reference whatever the outcome.
            document = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try

                Dim objReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    '''Si on n'a pas pu sauvegarder le score, on ferme tout pour libérer le dossier eleve de son appartenance.
                    If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                        ' If this closing step fails, its state is returned in place of the
                        ' CommonTasks state. For non-Ok states other than None, nothing is closed
                        ' before returning.
                        Dim objReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                        If objReadyState2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                            Return objReadyState2
                        End If
                    End If
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If

                'Restauration des paramètres du document
                My.Component.TestComplete.RestoreParamDocument(userParameters)

                'Fermeture du fichier de travail
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                'Fermeture des autres fichiers ouverts
                objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' The document parameters are restored before the working file is closed, while
                ' RestoreParamDocument and CloseWorkingFile report nothing back. Only
                ' CloseOtherFiles can stop the sequence at this point.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If

                'Restauration des paramètres de l'utilisateur
                My.Component.TestComplete.RestoreUserParameters(userParameters)

                ' This same folder-wide closing also runs on the success path, after user
                ' parameters are restored and before FinalTasks.
                objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If

                objReadyState = My.Component.TestComplete.FinalTasks(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                    Return objReadyState
                End If
        Catch objExc As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch objExc As Exception
            Dim objException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, objExc)
            objException.ErrorNumber = enuExceptionNumber.AU3x8511_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objException.ToString())
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw objException
        End Try

        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        ' Reached only after every cleanup step has returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
