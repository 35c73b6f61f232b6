' Runs one graded Excel exercise through the plugin lifecycle. PreInit checks that the required
' application is available and saves the user's settings. Init copies the source workbook into the
' working folder and opens it. InitComplete writes a comment and an active cell, then records the
' sheet count and names. PreTest checks the workbook against that record, Test scores the user's
' table, and TestComplete closes files and restores the settings. The fields carry state between
' calls (userParameters from PreInit to TestComplete, workbookManager from InitComplete to
' PreTest), so the phases must run in that order on one instance.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Diagnostics
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports eo = TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports outils = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools



''' <summary>
''' Each override calls its AssignedUnitModel base method only when its own checks pass. Any non-Ok
''' state is returned to the caller as is, without reaching the base. Unexpected exceptions are
''' wrapped in a WindowsApplicationException carrying the phase's number, while one already of that
''' type is rethrown unchanged.
''' </summary>
Friend Class AU4x8602
    Inherits AssignedUnitModel

#Region "Constantes"
    ''' <summary>
    ''' One error number per lifecycle phase, set on the wrapping exception so callers can tell
    ''' which phase failed; GetListObject reuses the Test number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8602_PreInit_Error = &H3D8598A
        AU4x8602_Init_Error = &H3D8598B
        AU4x8602_InitComplete_Error = &H3D8598C
        AU4x8602_PreTest_Error = &H3D8598D
        AU4x8602_Test_Error = &H3D8598E
        AU4x8602_TestComplete_Error = &H3D8598F
    End Enum
#End Region

#Region "Attributs privés"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete; it stays Nothing
    ''' if PreInit returned early before saving.
    ''' </summary>
    Private userParameters As outils.UserParameters
    Private processInfo As ProcessStartInfo
    ''' <summary>
    ''' Shared snapshot: InitComplete fills its comment cells, active cells, sheet count and sheet
    ''' names, and PreTest compares the live workbook against them.
    ''' </summary>
    Private workbookManager As New outils.WorkbookManager

#End Region

#Region "Attributs protégés"
#End Region

#Region "Propriétés publiques"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
#End Region

#Region "Propriétés privées"
#End Region

#Region "Propriétés protégées"
    'Elle ne sont accessibles que pour les classes héritées.
    Protected Property Paths() As eo.Component.Paths
        Get
            ' Narrows the base pioPaths to the Excel Paths type; if pioPaths holds another type,
            ' CType throws InvalidCastException, which a phase wraps with its own error number.
            Return CType(pioPaths, eo.Component.Paths)
        End Get
        Set(ByVal value As eo.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Constructeurs - destructeurs"
#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' contrôles pré-initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Est ce que l'application requise pour cette unité est disponible
            Dim enuNeededApplicationState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returning here leaves the user's parameters unsaved and the base PreInit uncalled,
            ' so the caller gets the application's own not-ready state.
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuNeededApplicationState
            End If

            'Tasks communes
            Dim strProcessName As String = Resources.ApplicationProcessName()
            Dim preInitTask As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strProcessName, preInitTask)

            ' Sauvegarde des paramètres utilisateurs et positionnement vers ceux requis pour cette unité
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Bare Throw keeps the original stack trace and the error number already set by the
            ' inner code.
            Throw
        Catch ex As Exception
            ' Any other failure becomes a WindowsApplicationException tagged as a PreInit error,
            ' with the original exception kept as inner exception.
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_PreInit_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw windowsApplicationException
        End Try

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' contrôles initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it whether the copy succeeds or
        ' fails.
        Dim fileInfos As Base.Component.FileInfos

        Try

            ' copie du fichier de départ vers le répertoire de travail
            Dim FoldersInfo As New Base.Component.FolderInfos
            With FoldersInfo
                ' Paths(Resources) is the working folder; the file named by File_SourceName_1 is
                ' copied there under the name File_DestinationName_1.
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
                fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                .FileInfosList.Add(fileInfos)
            End With

            ' The copy happens before opening, so the workbook the user edits is the working copy
            ' and the source file stays untouched.
            Base.Component.FileSystem.FileCopy(FoldersInfo)

            ' lancement de l'application,
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            ' Maximises the active window, which after Activate belongs to the workbook just
            ' opened.
            If wb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' tâches communes (initialisation des logs, ...)
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_Init_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw windowsApplicationException
        Finally
            fileInfos = Nothing
        End Try


        outils.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()


    End Function

    ''' <summary>
    ''' tâches à réaliser en fin d'initialisation de l'unité
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Cleared in Finally so the local reference to the COM workbook does not outlive the
        ' method.
        Dim Wbk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        Try

            'Mise en mémoire de la cellule et des commentaires
            Wbk = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The pair (1, "E91") is both the input to CreateComment here and the list PreTest
            ' later passes to IsCommentOK, so the two must stay in step.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E91"))
            My.Component.InitComplete.CreateComment(Resources, Wbk, workbookManager.CommentCells)

            ' The pair (1, "E1") is passed to ActiveCell the same way the comment cells are passed
            ' to CreateComment.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "E1"))
            My.Component.InitComplete.ActiveCell(Resources, Wbk, workbookManager.ActiveCells)

            ' Stockage du nombre de feuilles et de leur nom
            workbookManager.SheetsCount = Wbk.Sheets.Count
            ' Interop sheet collections are 1-based, so the loop runs from 1 to Count. Names are
            ' stored in sheet order for IsSheetsNameOK to compare. For example, a three-sheet
            ' workbook records SheetsCount 3 and three names.
            For i As Integer = 1 To Wbk.Sheets.Count
                workbookManager.SheetsNames.Add(CType(Wbk.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Sauvegarde du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_InitComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw windowsApplicationException
        Finally
            ' Releases the local workbook reference on success and on failure alike.
            Wbk = Nothing
        End Try

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' contrôles pré-test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim wbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim enuNeededApplicationState As AssignedUnit.ReadyState


        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order and stop at the first non-Ok state, which is returned as
        ' is; only when all pass does the base PreTest run.
        Try

            ' Tâches de prétest communes : vérifie que le nombre de fichiers ouverts correspond à 1 fichier excel + 2 fichiers de ressources jalralor
            enuNeededApplicationState = My.Component.PreTest.CommonTasks(Resources)
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            ' Brings the application forward after the common checks and before the edit-mode
            ' test.
            My.Component.ApplicationManager.Activate()

            ' Test si l'application est en mode actif
            enuNeededApplicationState = My.Component.PreTest.IsInEditMode(Resources)
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            ' wbk is assigned nowhere else in this method, so the checks below work on whatever
            ' workbook this call yields.
            enuNeededApplicationState = My.Component.PreTest.GetWorkBook(Resources, wbk, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Test si le nombre de document excel ouvert correspond à 1
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            enuNeededApplicationState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' Test si la fenetre n'est pas cachée
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            enuNeededApplicationState = My.Component.PreTest.IsWorkBookActive(Resources, wbk)
            ' Test si la fenetre est active
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            ' Compares the live sheet count with the SheetsCount recorded in InitComplete. For
            ' example, a sheet the user added makes 4 against a recorded 3, and the state is
            ' returned instead of Ok.
            enuNeededApplicationState = My.Component.PreTest.IsSheetNumberOK(Resources, wbk, workbookManager.SheetsCount)
            ' Test si le nombre de feuille est identique au nombre stocké dans l'initcomplete
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            enuNeededApplicationState = My.Component.PreTest.IsSheetsNameOK(Resources, wbk, workbookManager.SheetsNames)
            ' Test si le nom des feuilles est conforme à celui stocké dans l'initcomplete
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

            ' Compares against the same CommentCells list that InitComplete used to create the
            ' comment.
            enuNeededApplicationState = My.Component.PreTest.IsCommentOK(Resources, wbk, workbookManager.CommentCells)
            ' Test si le commentaire a bien été modifié
            If Not enuNeededApplicationState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuNeededApplicationState
            End If

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_PreTest_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw windowsApplicationException
        Finally
            ' Releases the workbook reference whichever path the method leaves by.
            wbk = Nothing
        End Try

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' tests spécifiques à l'unité : ex : tests package, tests exécution et affichage
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim listObjectSheet2Com2 As Microsoft.Office.Interop.Excel.ListObject = Nothing

        ' result is replaced before anything else, so the caller's variable always holds a fresh
        ' Result even if a later step throws.
        result = New Interfaces.AssignedUnit.Result
        ' Reads the first sheet of the active workbook before the Try. A failure here is not
        ' wrapped with the Test error number, and no start trace is written.
        workSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Test si la liste existe
            If workSheet.ListObjects.Count = 0 Then
                ' A wrong answer is still a successful run: each failing branch sets Score 0 with
                ' its own message and returns Ok. An empty table list gives Html_Response_SRF,
                ' tables without the expected one give Html_Response_B, and the wrong style gives
                ' Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Nothing here means the sheet has tables, but none whose data range is the one
            ' GetListObject looks for.
            listObjectSheet2Com2 = GetListObject(workSheet)

            'Test si la bonne liste a été créée
            If listObjectSheet2Com2 Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si le bon style a été changé
            If CType(listObjectSheet2Com2.TableStyle, Microsoft.Office.Interop.Excel.TableStyle).Name <> Resources.GetStringValue("Var_TableStyle") Then
                ' Compares the table style name with Var_TableStyle using VB's default binary
                ' comparison, so case and spelling must match exactly.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when the expected table exists and carries the expected style.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_Test_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw windowsApplicationException
        Finally
            ' Both COM references are cleared on every exit, including the early scoring returns.
            workSheet = Nothing
            listObjectSheet2Com2 = Nothing
        End Try

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' fermeture de tous les documents
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Gestion des messages non visibles
            Dim enuAppState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not enuAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If enuAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not enuState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuState
                    End If
                End If
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAppState
            End If

            ' Test si l'application est en mode actif
            enuAppState = My.Component.PreTest.IsInEditMode(Resources)
            If Not enuAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAppState
            End If

            ' Its return value is not checked; failures here surface only as exceptions.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Early returns from here on skip restoring the user's parameters, clearing
            ' workbookManager and the base TestComplete.
            enuAppState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not enuAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAppState
            End If

            ' Restauration des paramètres systeme et utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' ferme les fichiers négligés, s'il en reste
            enuAppState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final sweep's state is returned as is if it is not Ok, ending the phase before
            ' the base TestComplete.
            If Not enuAppState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAppState
            End If

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_TestComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw windowsApplicationException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Fonctions privées"

    ''' <summary>
    ''' Returns the first table on the sheet whose data body, without the header row, is exactly
    ''' A2:D90, or Nothing. For example, a table with headers in row 1 spanning A1:D90 matches, but
    ''' one spanning A1:D89 does not.
    ''' </summary>
    Private Function GetListObject(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.ListObject

        Dim listObject As Microsoft.Office.Interop.Excel.ListObject = Nothing

        outils.TraceHelp.DebutTrace(Me.GetType.ToString, "GetListObject")

        Try

            ' The loop reuses the local declared above, which the Finally block clears.
            For Each listObject In sheet.ListObjects

                ' Address() with default arguments gives the absolute A1 form, hence the dollar
                ' signs in the literal. A table with no data rows has no DataBodyRange, and
                ' reaching it throws into the generic Catch below.
                If listObject.DataBodyRange.Address() = "$A$2:$D$90" Then
                    outils.TraceHelp.FinTrace(Me.GetType.ToString, "GetListObject", "retour de la liste")
                    Return listObject
                End If

            Next

        Catch ex As WindowsApplicationException
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "GetListObject")
            Throw
        Catch ex As Exception
            ' Test's first Catch rethrows this WindowsApplicationException unchanged, so it
            ' carries the Test error number itself.
            Dim windowsApplicationException As New WindowsApplicationException("Une erreur est survenue dans la fonction GetListObject de la classe : " & Me.GetType.ToString(), ex)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8602_Test_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString())
            outils.TraceHelp.FinTrace(Me.GetType.ToString, "GetListObject")
            Throw windowsApplicationException
        Finally
            ' Runs even after the Return inside the loop; the table to return is already
            ' evaluated, so clearing the local does not affect the caller.
            listObject = Nothing
        End Try

        outils.TraceHelp.FinTrace(Me.GetType.ToString, "GetListObject", "pas de liste")
        ' No table matched, and Test turns this into the Html_Response_B message with Score 0.
        Return Nothing

    End Function

#End Region

#Region "Fonctions protégées"
#End Region

End Class
