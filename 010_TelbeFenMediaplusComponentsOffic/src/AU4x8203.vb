' Runs one Excel exercise through the plugin lifecycle. PreInit checks the workstation and saves
' the user's settings, and Init copies the source workbook into the working folder and opens that
' copy. InitComplete annotates the workbook and records its sheet count and names, PreTest checks
' the open workbook against that record, Test scores the window zoom, and TestComplete closes the
' files and restores the saved settings. The fields userParameters and workbookManager carry state
' from one phase to a later one, so the phases depend on running in that order. Each phase opens
' and closes a trace, and wraps any unexpected exception in a WindowsApplicationException that
' carries that phase's number.
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common

''' <summary>
''' Each override returns the first non-Ok ReadyState from its checks as soon as one appears. It
''' returns the matching base-class function only after every one of its own steps has passed.
''' </summary>
Friend Class AU4x8203
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds one error number for each lifecycle phase. The catch-all handler of that phase writes
    ''' it to ErrorNumber, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8203_PreInit_Error = &H3D85778
        AU4x8203_Init_Error = &H3D85779
        AU4x8203_InitComplete_Error = &H3D8577A
        AU4x8203_PreTest_Error = &H3D8577B
        AU4x8203_Test_Error = &H3D8577C
        AU4x8203_TestComplete_Error = &H3D8577D
    End Enum

#Region " Variables "
    ''' <summary>
    ''' Set at the end of PreInit and handed back in TestComplete to RestoreUserParameters. It stays
    ''' Nothing if PreInit returns early or throws before reaching that assignment.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete and read in PreTest by the sheet count, sheet name and comment
    ''' checks, so InitComplete has to run before PreTest. TestComplete sets it to Nothing only at
    ''' its very end.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

#Region " Constructeur "
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property


    ''' <summary>
    ''' Gives the base-class pioPaths field back as Component.Paths through a CType cast, and the
    ''' setter writes to that same field. If the stored object is not a Component.Paths, the cast
    ''' throws.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " Méthodes "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Heap
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Runs IsValidApplication before anything else. When it reports anything other than Ok,
        ' the method returns that state and skips the common tasks and the saving of user
        ' parameters.
        Try
            'Vérifie la configuration poste (application installée, prog en cours, message 1ere utilisation)
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Réalise un ensemble de taches courante en PreInit
            Dim processName As String = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            ' AU101 is passed in as Nothing and is not read again in this method.
            My.Component.PreInit.CommonTasks(processName, AU101)

            'Save User Registry
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' The bare Throw keeps the original exception and its stack trace. This stops an error
            ' already wrapped by a helper from being wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, which is traced as an error. The end trace is still
            ' written before it is thrown.
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_PreInit_Error
            Trace.TraceError("Error : " & UnitRunningEx.ToString)
            'Fin de Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw UnitRunningEx
        End Try

        'Fin de Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after every step above has succeeded, so the base class's ReadyState
        ' becomes the result of the phase.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Using
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can also reach it.
        Dim fileInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try


            'On CopieXXXX

            Dim folderInfo As New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            ' The same working folder is passed to FinalTasks here and to
            ' CloseAllFilesInJalralorFolders in TestComplete, so these must stay one path.
            folderInfo.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' The destination name read from File_DestinationName_1 is the same key used below to
            ' open the workbook, and in PreTest to find and check it. Changing it here means the
            ' copied file and the file checked later no longer match.
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            ' The copy must finish before the Open call below, because Excel opens the copy in the
            ' working folder and not the source file.
            FileSystem.FileCopy(folderInfo)

            ' Ouverture de la feuille excel
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing)

            ' Activation de la feuille de calcul
            DirectCast(wb, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' On Maximise l'application
            If (wb IsNot Nothing) Then
                ' Sets the state of the application's active window, which is the workbook just
                ' activated above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the same working folder as the copy destination, as the comment above the
            ' DestinationFolder assignment requires.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Me.Resources))

        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_Init_Error
            Trace.TraceError("Error : " & UnitRunningEx.ToString)
            'Fin de Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw UnitRunningEx
        Finally
            ' The Finally block clears the local reference on every exit path, whether the method
            ' succeeds or throws.
            fileInfo = Nothing
        End Try
        'Fin de Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")


        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Heap
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'WorkBook
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            'Récupération du workbook
            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Valorisation des commentaires
            With workbookManager.CommentCells
                ' Each entry pairs an integer with a cell address. Key 1 appears twice (L11 and
                ' E13), and keys 2, 3 and 4 each point to D11. PreTest later passes this same list
                ' to IsCommentOK, so any change here also changes what that check compares
                ' against.
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "E13"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, objWorkBook, workbookManager.CommentCells)

            'Valorisation des cellule active
            With workbookManager.ActiveCells
                ' Pairs the keys 4 down to 1, in that order, with cell A1 before passing them to
                ' ActiveCell.
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, objWorkBook, workbookManager.ActiveCells)

            'Valorisation du nobre de feuille 
            workbookManager.SheetsCount = objWorkBook.Sheets.Count

            'Valorisation du nom des feuille dans le workbook
            For i As Integer = 1 To objWorkBook.Sheets.Count
                ' Excel's Sheets collection starts at index 1, so the loop runs from 1 through
                ' Count. The names are stored in workbook order, and PreTest compares them with
                ' IsSheetsNameOK.
                workbookManager.SheetsNames.Add( _
                    DirectCast((DirectCast(objWorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet)), Microsoft.Office.Interop.Excel._Worksheet).Name)
            Next i

            'Sauvegarde
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_InitComplete_Error
            Trace.TraceError("Error : " & UnitRunningEx.ToString)
            'Fin de Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw UnitRunningEx
        Finally
            ' The Finally block drops the local workbook reference on every exit path.
            objWorkBook = Nothing
        End Try
        'Fin de Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Heap
        Dim uiReturnCode As AssignedUnit.ReadyState
        ' Starts as Nothing. The workbook checks below only receive it after GetWorkBook has
        ' reported Ok.
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tache commune (intruction, solutoin)
            uiReturnCode = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every check below follows the same rule: the first result that is not Ok is returned
            ' at once, and the remaining checks are skipped.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Activer l'application 
            My.Component.ApplicationManager.Activate()

            'Test si on est en mode edition
            uiReturnCode = My.Component.PreTest.IsInEditMode(Me.Resources)
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie que le Workbook est ouvert
            uiReturnCode = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The expected path is built from the same File_DestinationName_1 key that Init used
            ' for the copied workbook.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie que le Workbook est caché
            uiReturnCode = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie que le Workbook est actif
            uiReturnCode = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkBook)
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie le nombre de feuilles
            uiReturnCode = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsCount)
            ' Compares against the sheet count recorded in InitComplete. For example, if the
            ' workbook had 4 sheets then and has 5 now, this returns the non-Ok state from
            ' IsSheetNumberOK.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie les noms des feuilles du document
            uiReturnCode = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsNames)
            ' Uses the names recorded in InitComplete, in the same workbook order.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie les commentaires du document
            uiReturnCode = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, workbookManager.CommentCells)
            ' Checks against the same CommentCells list that InitComplete used to create the
            ' comments.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

            'Vérifie l'affichage de la page
            uiReturnCode = My.Component.PreTest.IsCaptionWindowCorrect(Me.Resources)
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return uiReturnCode
            End If

        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_PreTest_Error
            Trace.TraceError("Error : " & UnitRunningEx.ToString)
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw UnitRunningEx
        Finally
            objWorkBook = Nothing
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        '------------------------------------------------------------
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' result is replaced with a new object before anything else runs, so the caller always
    ''' receives a fresh Result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Heap
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The zoom is compared as text. A zoom of 100 gives "100" and passes, while 75 gives score
        ' 0 and the Html_Response_SRF message. A failed check still returns an Ok ReadyState,
        ' because the outcome is carried by result.Score and result.Message and not by the state.
        Try
            'Vérification du zoom
            If My.Component.ApplicationManager.Application.ActiveWindow.Zoom.ToString <> "100" Then
                'Affecte 0 en score
                result.Score = 0
                'Affecte le message d'erreur
                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")

                'Trace de fin avec message d'erreur
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                'Retoure le bon résultat
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the zoom text equals "100".
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue" _
                                         & " durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_Test_Error
            Trace.TraceError("Error : " &
        UnitRunningEx.ToString)
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw UnitRunningEx

        Finally
        End Try

        'Fin de trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok without calling the base class's Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '-------------------------------------------------------------------------------
        'Basic Heap
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Réalise un ensemble de taches communes (App.Iconized)
            Dim uiReturnCode As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from CommonTasks stops the normal closing steps below.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state leads to closing the files in the working and template
                ' folders. Any other non-Ok state is returned without that cleanup.
                If uiReturnCode.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' A failure while closing takes priority and is returned in place of the None
                    ' state.
                    Dim closeReturnCode As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin de trace
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReturnCode
                    End If
                End If
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' If the folder cleanup succeeded, the original None state, or any other non-Ok
                ' state from CommonTasks, is still returned to the caller.
                Return uiReturnCode
            End If

            'Test si on est en mode edition
            uiReturnCode = My.Component.PreTest.IsInEditMode(Me.Resources)
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return uiReturnCode
            End If

            'Ferme le fichier WorkingFile
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Ferme les fichiers restant si ils existent
            uiReturnCode = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseWorkingFile has run before this point, and its return value is not checked.
            ' Only this call can stop the sequence here.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return uiReturnCode
            End If

            'On restaure les paramètres enregistrés
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Ferme tous les fichiers des dossiers de travail
            uiReturnCode = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after the user parameters have been restored, so an early return here still
            ' leaves those settings restored.
            If uiReturnCode.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return uiReturnCode
            End If

        Catch ex As WindowsApplicationException
            'Fin de trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim UnitRunningEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            UnitRunningEx.ErrorNumber = enuExceptionNumber.AU4x8203_TestComplete_Error
            Trace.TraceError("Error : " & UnitRunningEx.ToString)
            'Fin de Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw UnitRunningEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing

        'Fin de Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")


        ' Reached only after every closing step has reported Ok and workbookManager has been
        ' released.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Fonctions/méthodes Privées "
#End Region

End Class
