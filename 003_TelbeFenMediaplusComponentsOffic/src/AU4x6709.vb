' Runs one Excel exercise through a staged lifecycle. PreInit checks the application and saves the
' user's settings. Init copies the exercise file into a working folder and opens it. InitComplete
' records the expected comment cells, active cells and sheet names in the shared workbookManager.
' PreTest checks the open workbook against that record, Test grades a consolidation on the sixth
' sheet, and TestComplete closes files and restores the saved settings. Each phase opens and
' closes a trace entry, rethrows WindowsApplicationException unchanged, and wraps any other
' exception in one carrying that phase's error number.
Imports MsExcel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component


''' -----------------------------------------------------------------------------
''' <summary>
''' Représente l'unité d'exercice AU4x6709.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------------
Friend Class AU4x6709
    Inherits AssignedUnitModel

#Region " Déclarations "

    ''' <summary>
    ''' Set by PreInit from SaveUserParameters and handed to RestoreUserParameters in TestComplete.
    ''' It stays Nothing if PreInit returned early or failed before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled only by InitComplete. PreTest reads SheetsCount,
    ''' SheetsNames and CommentCells from it, so its checks compare the workbook against what was
    ''' captured when InitComplete ran.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()
#End Region

#Region " Enum "

    ''' <summary>
    ''' One error number per lifecycle phase. Each is set on the WindowsApplicationException that
    ''' the matching phase builds around an unexpected exception, so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6709_PreInit_Error = 12360768
        AU4x6709_Init_Error = 12360769
        AU4x6709_InitComplete_Error = 12360770
        AU4x6709_PreTest_Error = 12360771
        AU4x6709_Test_Error = 12360772
        AU4x6709_TestComplete_Error = 12360773
    End Enum

#End Region

#Region " Implementation AssignedUnitModel "

    ''' -----------------------------------------------------------------------------
    '''  <summary>
    ''' GUID de la classe.
    ''' </summary>
    '''  <remarks>
    '''  Ce Guid doit être le même que celui du fichier login.dll.config (assignedUnit GUID).
    '''  </remarks>
    '''  <history>
    '''  </history>
    '''  -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Représente les chemins de la classe.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            ' Paths is used in two ways below: as an object exposing SourceFilePath, WorkingFile
            ' and TemplateFolder, and through a default indexer taking Resources that yields the
            ' working destination folder.
            Return pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    '''  <summary>
    ''' Pré-initilaisation de la classe.
    ''' </summary>
    '''  <history>
    '''  </history>
    '''  -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Renseignement de la date et de l'up dans le fichier trace
        '----------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' Tasks run only after the application check succeeds. A non-Ok state is returned as is,
        ' with the trace closed, and userParameters is left unset.
        Try
            ' Vérification des composants
            '----------------------------
            Dim lobjReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lobjReadyState
            End If

            ' Lancement des tâches 
            '---------------------
            Dim lstrApplicationProcessName As String = Resources.ApplicationProcessName
            Dim lobjAU101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(lstrApplicationProcessName, lobjAU101)
            ' Keeps the user's parameters as they are now so that TestComplete can put them back
            ' after the exercise.
            userParameters = My.Component.PreInit.SaveUserParameters()

            ' Renseignement de la date et de l'up dans le fichier trace
            '----------------------------------------------------------
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException carries its own error
            ' number. Only the trace is closed, and the bare Throw keeps the original stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is kept as the inner exception of a new
            ' WindowsApplicationException. It is logged with Trace.TraceError before being thrown.
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_PreInit_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw lobjWindowsApplicationException
        End Try
        ' On success the result comes from the base class PreInit, not from the checks above.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' -----------------------------------------------------------------------------
    '''  <summary>
    ''' Intialisation de la classe.
    ''' </summary>
    '''  <history>
    '''  </history>
    '''  -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        ' These locals are declared outside the Try so the Finally block can clear them whatever
        ' path is taken.
        Dim lobjFileInfos As FileInfos
        Dim lobjFolderInfos As FolderInfos
        Dim lobjWorkBook As MsExcel.Workbook = Nothing

        ' Renseignement de la date et de l'up dans le fichier trace
        '----------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            ' Copie des fichiers dans les répertoires de travail 
            '--------------------------------------------------
            lobjFolderInfos = New FolderInfos
            ' The source is the fixed source path. The destination is the working folder returned
            ' by the Paths indexer for these Resources, the same folder later passed to FinalTasks
            ' and to TestComplete.
            lobjFolderInfos.SourceFolder = Paths.SourceFilePath
            lobjFolderInfos.DestinationFolder = Paths(Resources)

            ' Both file names come from resource keys. File_DestinationName_1 is read again in
            ' Init, PreTest and the visibility check to find the working copy, so all these uses
            ' point at the same file.
            lobjFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            lobjFolderInfos.FileInfosList.Add(lobjFileInfos)

            ' The copy has to finish before the Open below, which opens the copied file in the
            ' working folder rather than the source.
            FileSystem.FileCopy(lobjFolderInfos)

            ' Ouverture du classeur
            '----------------------
            lobjWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the new workbook makes it Excel's active one. The maximize step below
            ' works through ActiveWindow, and InitComplete later reads ActiveWorkbook on the
            ' strength of this activation.
            lobjWorkBook.Activate()
            If lobjWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            End If

            ' Lancement des tâches 
            '---------------------
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_Init_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw lobjWindowsApplicationException
        Finally
            ' Only the managed references are dropped here. The workbook stays open in Excel for
            ' the later phases.
            lobjWorkBook = Nothing
            lobjFileInfos = Nothing
            lobjFolderInfos = Nothing
        End Try

        ' Reached only when no exception was thrown; the base class decides the returned state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' -----------------------------------------------------------------------------
    '''  <summary>
    ''' Complete le initialisation après avoir tester la présence de tous les composants.
    ''' </summary>
    '''  <history>
    '''  </history>
    '''  -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        ' Kept outside both Try blocks so the outer Finally can clear it after either a success or
        ' a rethrow.
        Dim lobjWorkBook As MsExcel.Workbook = Nothing

        ' Renseignement de la date et de l'up dans le fichier trace
        '----------------------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            Dim intI As Integer
            'Remplissage de la classe WorkbookManager qui servira de base aux différents pré-tests
            Try
                ' Relies on Init having opened and activated the working file. Whatever workbook
                ' is active at this moment gets the comments and is saved below.
                lobjWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' Liste de cellules obligatoires 
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D7"))
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(5, "D7"))

                ' CreateComment receives the five numbered addresses just added. The same list
                ' goes to IsCommentOK in PreTest, so a change here changes what PreTest expects.
                ' Entries 4 and 5 both name D7.
                My.Component.InitComplete.CreateComment(Resources, lobjWorkBook, workbookManager.CommentCells)

                ' Liste de cellules actives ou selectionnées atendues par le scénario au moment de l'enregistrement
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                ' Six numbered entries; entry 3 is the range E4:E6 rather than a single cell. The
                ' whole list is passed to ActiveCell just below.
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "B83"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "E4:E6"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(5, "A1"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(6, "A2"))

                My.Component.InitComplete.ActiveCell(Resources, lobjWorkBook, workbookManager.ActiveCells)

                ' Liste des feuilles du classeur de travail
                workbookManager.SheetsCount = lobjWorkBook.Sheets.Count
                ' The Excel Sheets collection starts at 1, so the loop runs from 1 to Count. For a
                ' workbook of six sheets it records SheetsCount 6 and six names in sheet order.
                ' Each sheet is cast to Worksheet, so a sheet of another kind raises and is
                ' reported as an InitComplete error.
                For intI = 1 To lobjWorkBook.Sheets.Count
                    workbookManager.SheetsNames.Add(CType(lobjWorkBook.Sheets(intI), MsExcel.Worksheet).Name)
                Next
                ' Saving writes the comments and selections set above into the working file before
                ' the user starts the exercise.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                ' Same rule as in the other phases: already-numbered exceptions are rethrown
                ' unchanged after the trace is closed.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Throw
            Catch ex As Exception
                ' Wraps unexpected failures with the InitComplete number; the message text matches
                ' the one used by Init.
                Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
                lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_InitComplete_Error
                Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Throw lobjWindowsApplicationException
            End Try
        Finally
            ' The outer Finally runs after the inner handlers have rethrown, so the reference is
            ' cleared on every path.
            lobjWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' Only reached when every step succeeded; the base class decides the returned state.
        Return MyBase.InitComplete
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-tests de la classe et de son éxecution.
    ''' </summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        ' The checks below run in a fixed order. Each assigns lobjResultat, and the first state
        ' that is not Ok is returned with the trace closed, so later checks never run after a
        ' failure.
        Dim lobjResultat As ReadyState
        Dim lobjWorkBook As MsExcel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'Tests Généraux
            '--------------
            lobjResultat = My.Component.PreTest.CommonTasks(Resources)
            ' General checks come first; any non-Ok state from them is returned unchanged.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Activation du classeur
            My.Component.ApplicationManager.Activate()

            ' Controle de l'état d'édition du document (mode édition)
            lobjResultat = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check follows the activation above, so it applies to the application
            ' just brought forward.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Pré test de la présence du Wokbook
            lobjResultat = My.Component.PreTest.GetWorkBook(Resources, lobjWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' lobjWorkBook goes in still Nothing, and every specific check below uses it after
            ' this call, so those checks depend on this one passing.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Pré test du visibilité de la feuille
            lobjResultat = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Visibility is checked by the destination file name, not by the workbook object.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Pré test de l'etat du classeur
            lobjResultat = My.Component.PreTest.IsWorkBookActive(Resources, lobjWorkBook)
            ' Checks the state of the workbook found by GetWorkBook.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            'Tests Spécifiques
            '-----------------

            ' Test du nombre de fichier de travail
            lobjResultat = My.Component.PreTest.IsSheetNumberOK(Resources, lobjWorkBook, workbookManager.SheetsCount)
            ' Compares against SheetsCount as recorded in InitComplete, not against a fixed
            ' number.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Test de la validité du nom des feuilles de travail
            lobjResultat = My.Component.PreTest.IsSheetsNameOK(Resources, lobjWorkBook, workbookManager.SheetsNames)
            ' The expected names are the list gathered in InitComplete in sheet order.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Test de la présence des commentaires
            lobjResultat = My.Component.PreTest.IsCommentOK(Resources, lobjWorkBook, workbookManager.CommentCells)
            ' Uses the same CommentCells list that CreateComment received in InitComplete.
            If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lobjResultat
            End If

            ' Test des cellules du classeur de test
            Dim intI As Integer
            ' Sheets 4 and 5, by position, are checked at A2:B5. These are the two sheets and the
            ' range that Test expects to find as consolidation sources.
            For intI = 4 To 5
                lobjResultat = My.Component.PreTest.IsValidCell(Resources, CType(lobjWorkBook.Sheets(intI), MsExcel.Worksheet), "A2:B5")
                If lobjResultat.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                    Return lobjResultat
                End If
            Next

        Catch ex As WindowsApplicationException
            ' Same trace-then-rethrow handling as in the other phases.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Unexpected failures, such as a missing sheet at index 4 or 5, are wrapped with the
            ' PreTest number.
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_PreTest_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw lobjWindowsApplicationException
        Finally
            ' Clears the local reference on every exit, including the early returns above.
            lobjWorkBook = Nothing
        End Try
        ' Reached only when every check passed; the base class decides the final state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Test d'exécution de la classe.
    ''' </summary>
    ''' <param name="result">Résultat du test</param>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' These locals are declared up front so the Finally block can clear them on any exit.
        Dim lobjWorksheet As MsExcel.Worksheet = Nothing
        Dim lobjWorkBook As MsExcel.Workbook = Nothing
        Dim larrMultiRange As Array = Nothing
        Dim objConsolidationSources As Object = Nothing
        Dim larrArrayOptions As Array
        ' A new Result is assigned before any check, so the caller's variable is replaced even if
        ' an exception follows.
        result = New Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Sheet 6 is taken by position as the sheet that should hold the consolidation.
            lobjWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            lobjWorksheet = lobjWorkBook.Sheets(6)

            ' ======== Test de la présence de la plage de consolidation ========  
            objConsolidationSources = lobjWorksheet.ConsolidationSources

            ' Test si ConsolidationSources contient une valeur ...
            If objConsolidationSources Is Nothing Then
                ' A missing consolidation is graded, not treated as an error. Score 0 and response
                ' A are set, and the phase still returns Ok.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' ... et si cette valeur est un tableau
            If TypeOf objConsolidationSources Is Array Then
                ' If ConsolidationSources is present but not an array, this block is skipped and
                ' grading goes on to the function check.
                larrMultiRange = CType(objConsolidationSources, Array)

                ' Test si le tableau a 2 entrées
                If larrMultiRange.Length <> 2 Then
                    ' Exactly two sources are required. For example, three sources give response
                    ' B.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Test si les deux entrées contiennent les bonnes plages
                Dim intI As Integer
                ' Indexes 1 and 2 are read from the array returned by Excel interop.
                For intI = 1 To 2
                    ' Each entry must match one of the two expected references built from the
                    ' names of sheets 4 and 5, so it fails only when it matches neither. With
                    ' sheets named S4 and S5, 'S4'!$A$2:$B$5 passes, while 'S4'!$A$2:$B$6 gives
                    ' response C.
                    If larrMultiRange.GetValue(intI).ToString <> "'" & CType(lobjWorkBook.Sheets(4), MsExcel.Worksheet).Name & "'!$A$2:$B$5" _
                    And larrMultiRange.GetValue(intI).ToString <> "'" & CType(lobjWorkBook.Sheets(5), MsExcel.Worksheet).Name & "'!$A$2:$B$5" Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' ======== Test de la fonction de consolidation ========  
            'Sous forme d'entier
            'Moyenne => -4106
            'Nombre => -4112
            'Nombrex => -4113
            'Max => -4136
            'Min => -4139
            'Produit => -4149
            'Ecartype => -4155
            'Ecartypep => -4156
            'Somme => -4157
            'Var => -4164
            'Varp => -4165

            ' Test de la valeur de ConsolidationFunction
            If lobjWorksheet.ConsolidationFunction <> MsExcel.XlConsolidationFunction.xlSum Then
                ' Any function other than xlSum gives response D with score 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Test si ConsolidationOptions est un tableau
            If TypeOf lobjWorksheet.ConsolidationOptions Is Array Then
                ' If ConsolidationOptions is not an array, the option check is skipped and the
                ' full score is given.
                larrArrayOptions = CType(lobjWorksheet.ConsolidationOptions, Array)

                ' Test si les 3 premières options de consolidation sont à l'état True
                Dim intI As Integer
                ' Entries 1 to 3 must all be True; the first False found gives response E.
                For intI = 1 To 3
                    ' A value that cannot convert to Boolean raises an exception, which is wrapped
                    ' as a Test error.
                    If CType(larrArrayOptions.GetValue(intI), Boolean) = False Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' Si tous les tests passent....
            result.Score = 100
            ' Reached only after every check above either passed or was skipped.
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            ' Rethrown unchanged after closing the trace, as in the other phases.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Unexpected failures, such as a missing sheet 6, become a numbered Test error instead
            ' of a graded result.
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_Test_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw lobjWindowsApplicationException
        Finally
            ' Releases every local on each exit path, including the graded early returns.
            lobjWorkBook = Nothing
            lobjWorksheet = Nothing
            objConsolidationSources = Nothing
            larrMultiRange = Nothing
            larrArrayOptions = Nothing
        End Try

        ' Ok is returned both here and on each graded failure. The grade is carried only by
        ' result.Score and result.Message.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    '''  <summary>
    ''' Tests complémentaires de la classe (analyse des fichiers résultats, ...)
    ''' </summary>
    '''  <history>    
    '''  </history>
    '''  -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        ' Clean-up runs in a fixed order, and any non-Ok state stops it with the trace closed.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' Tests Généraux
            '--------------
            Dim lobjReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None state from the general checks triggers closing the files in the
                ' Jalralor folders before returning. Any other non-Ok state is returned straight
                ' away.
                If lobjReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' The working folder and the template folder are passed in. If this closing
                    ' fails, its state is returned instead of the original one.
                    Dim lobjCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lobjCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return lobjCloseReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lobjReadyState
            End If

            'Tests Captures
            '--------------
            ' Contrôle de l'état d'édition du document (mode édition)
            lobjReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check runs before any file is closed.
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lobjReadyState
            End If

            ' Fermeture du classeur principal de travail sans enregistrement
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture des autres fichiers excel sans enregistrement
            lobjReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Runs after the main working file (index 1) has been closed without saving; other
            ' open Excel files are then closed without saving too.
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lobjReadyState
            End If

            ' Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture des fichiers excel appartenant aux dossiers Jalralor et jalralor de l'utilisateur
            lobjReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the user parameters saved in PreInit have been restored. It closes Excel
            ' files still open from the working and template folders.
            If lobjReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lobjReadyState
            End If

        Catch ex As WindowsApplicationException
            ' Same trace-then-rethrow handling as in the other phases.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Unexpected failures during clean-up are wrapped with the TestComplete number.
            Dim lobjWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            lobjWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x6709_TestComplete_Error
            Trace.TraceError("Error : " & lobjWindowsApplicationException.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw lobjWindowsApplicationException
        End Try
        ' Reached only when every clean-up step returned Ok; the base class decides the final
        ' state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
