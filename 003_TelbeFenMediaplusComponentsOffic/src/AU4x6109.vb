' Runs one graded Excel exercise through a fixed series of stages: prepare, open a working copy,
' snapshot it, check it is still usable, grade it, then close up. PreInit checks the running
' application and saves the user's settings in userParameters. Init copies the source workbook
' into the working folder and opens it. InitComplete adds comments and active cells, then records
' the sheet count, the sheet names and the displayed text of A13 in workbookManager. PreTest and
' Test compare the live workbook against that snapshot, so InitComplete must run first on the same
' instance. TestComplete closes files and gives the saved settings back.
Imports Microsoft.Office.Interop.Excel

Imports TelbeFen.Mediaplus
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Constants

Friend Class AU4x6109
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Filled at the end of PreInit and handed to RestoreUserParameters in TestComplete. If PreInit
    ''' returns early or throws before the save step, this field is still Nothing when TestComplete
    ''' passes it on.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Holds the snapshot that InitComplete builds and that PreTest and Test read. This class only
    ''' adds to its collections and never clears them. Test reads CellsReferenceText(0), which is
    ''' the first entry added.
    ''' </summary>
    Private workbookManager As New WorkbookManager
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives the source, working and template folders and the working-file path used by Init,
    ''' PreTest and TestComplete. It reads and writes pioPaths directly.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Holds one error number per stage. The number set on the wrapping exception shows which stage
    ''' failed. The values run consecutively in stage order.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6109_PreInit_Error = 12360274
        AU4x6109_Init_Error = 12360275
        AU4x6109_InitComplete_Error = 12360276
        AU4x6109_PreTest_Error = 12360277
        AU4x6109_Test_Error = 12360278
        AU4x6109_TestComplete_Error = 12360279
    End Enum

#End Region

#Region "Methodes"

    ''' <summary>
    ''' Returns the application check's state at once when it is not Ok, so the unit's own tasks and
    ''' the settings save do not run. On success it hands over to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim udtReadyState As ReadyState

            'Vérifie si l'application spécifié dans le fichier de langue est bien celle ouverte au démarrage du plugin
            udtReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Each early return closes the trace itself, because the trace call after End Try is
            ' reached only on the success path.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return udtReadyState
            End If

            Dim strApplicationProcessName As String
            strApplicationProcessName = Resources.ApplicationProcessName

            'Opérations propres à l'unité
            Dim udtAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, udtAU101)

            'Save User Parameters
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' This catch comes before the general one, so an exception that is already wrapped is
            ' rethrown with its stack intact. In the other order it would be wrapped a second
            ' time.
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The wrapped exception carries the stage's number, is logged once through
            ' Trace.TraceError, and is then thrown in place of the original, which is kept as the
            ' inner exception.
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_PreInit_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exFinal
        End Try
        'Affichage bilan de l'unité dans la trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file to the working folder under its destination name and opens that copy
    ''' in the running Excel instance. The user edits this copy, so the original source file is
    ''' never opened here.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim udtFileInfos As FileInfos
        Dim udtFolderInfos As FolderInfos
        Dim wrkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Création de lobjet destination
            udtFolderInfos = New FolderInfos
            'Affectation des chemin de fichier source
            udtFolderInfos.SourceFolder = Paths.SourceFilePath
            'Affectation du chemin de destination
            udtFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The destination name from "File_DestinationName_1" is used again to build the path
            ' opened below and to find the workbook in PreTest. All of these must resolve to the
            ' same file.
            udtFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            udtFolderInfos.FileInfosList.Add(udtFileInfos)
            'Appel de la fonction générique FileCopy
            FileSystem.FileCopy(udtFolderInfos)
            'Instanciation de la variable Excel Workbook
            wrkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the new copy the active workbook, so InitComplete and Test can reach it
            ' through ActiveWorkbook.
            wrkBook.Activate()
            If (Not (wrkBook Is Nothing)) Then
                ' Maximizes the active window, which after Activate is the copied workbook's
                ' window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' Runs the shared end-of-Init work for the working folder. It runs only after the copy
            ' has been opened.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_Init_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exFinal
        Finally
            'Libère tous objets
            wrkBook = Nothing
            ' The Finally block runs on every exit, including throws, and only drops local
            ' references. The workbook itself stays open for the user until TestComplete closes
            ' it.
            udtFileInfos = Nothing
            udtFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the expected state of the freshly opened copy, then saves it. The value kept for A13
    ''' is Range.Text, the formatted text Excel displays rather than the underlying value. It
    ''' becomes entry 0 of CellsReferenceText and is the reference for Test. Saving keeps the added
    ''' comments and active cells in the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim wrkSheet As Worksheet = Nothing
        Dim wrkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Trace des informations du classeur.
            wrkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each pair is an integer key with an A1-style address. D11 is registered under keys 1
            ' and 2. IsCommentOK checks the same list again in PreTest.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, wrkBook, workbookManager.CommentCells)

            'Cellule active
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A2"))
            My.Component.InitComplete.ActiveCell(Resources, wrkBook, workbookManager.ActiveCells)

            'Compte le nombre de feuille commencant par 1
            workbookManager.SheetsCount = wrkBook.Sheets.Count

            'Enregistre le nom de toutes les feuilles
            For i As Integer = 1 To wrkBook.Sheets.Count
                ' DirectCast to Worksheet throws InvalidCastException if a sheet is, for example,
                ' a chart sheet. The general catch then reports it as an InitComplete error.
                workbookManager.SheetsNames.Add(DirectCast(wrkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Selectionne la 1er feuille du classeur
            wrkSheet = wrkBook.Sheets(1)

            'Lit les valeurs des cellules et les sauvegarde dans un tableau
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A13", wrkSheet.Range("A13").Text.ToString))

            'Enregistre le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_InitComplete_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exFinal
        Finally
            wrkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the readiness checks in order and returns the first state that is not Ok. PreTest hands
    ''' over to the base PreTest only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim wrkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim udtReadyState As ReadyState
            'Tâches communes
            udtReadyState = My.Component.PreTest.CommonTasks(Resources)
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
            'Active l'application
            My.Component.ApplicationManager.Activate()
            ' The edit-mode check runs after Excel has been brought to the front and before any
            ' workbook lookup.
            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
            'Recherche le classeur souhaité en fonction du chemin et retourne la variable
            udtReadyState = My.Component.PreTest.GetWorkBook(Resources, wrkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
            'Vérifie que le classeur recherché ne soit pas masqué
            udtReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' The hidden check looks up the workbook by its destination file name, not by the
            ' reference found above.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If
            'Vérifie que le classeur recherché soit bien celui qui soit actif
            udtReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wrkBook)
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Test si le classeur possède le bon nombre de feuilles
            udtReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wrkBook, workbookManager.SheetsCount)
            ' Compares against the count recorded in InitComplete. A user who adds or deletes a
            ' sheet is stopped here, before grading.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Test si chaque Nom des feuilles sont OK
            udtReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wrkBook, workbookManager.SheetsNames)
            ' Compares against the names recorded in InitComplete, in the order they were
            ' captured.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            ' Sheet 1 must be the active sheet, and Test grades cell A13 of that same sheet.
            udtReadyState = My.Component.PreTest.IsSheetActive(Resources, wrkBook.Sheets(1))
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

            'Test si les commentaires se trouvent dans des cellules non fusionnées
            udtReadyState = My.Component.PreTest.IsCommentOK(Resources, wrkBook, workbookManager.CommentCells)
            ' Reuses the CommentCells list filled in InitComplete.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return udtReadyState
            End If

        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_PreTest_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exFinal
        Finally
            wrkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all of the checks above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades cell A13 of sheet 1 in the active workbook. The score is 0 or 100, and the message
    ''' comes from resources. Graded outcomes, including failures, return an Ok readiness state.
    ''' Only unexpected errors throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wrkBook As Workbook = Nothing
        Dim wrkSheet As Worksheet = Nothing
        Dim wrkRange As Range = Nothing
        Dim utfCommon As New Tools.Common

        ' Assigned before the Try, so the caller's ByRef variable already holds a fresh Result if
        ' anything later throws.
        result = New AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            wrkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            wrkSheet = wrkBook.Sheets(1)
            wrkRange = wrkSheet.Range("A13")

            'Teste si la cellule contient une erreur
            If (utfCommon.IsXLCVErr(wrkRange)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ''Teste si la cellule Contient du texte
            If wrkRange.Value() Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ''Teste si la valeur de la cellule est différente
            If wrkRange.Value().ToString.ToLower <> workbookManager.CellsReferenceText(0).Value.ToLower.Replace("12", "10") And _
                wrkRange.Value().ToString.ToLower <> workbookManager.CellsReferenceText(0).Value.ToLower.Replace("12", "10") & " " Then
                ' Reaching this point means the value matched neither form of the reference text.
                ' The reference is lower-cased and every "12" in it is replaced by "10", and one
                ' trailing space is also accepted. For example, a stored A13 text of "Total 12"
                ' gives "total 10", so "TOTAL 10" and "total 10 " both pass, while "total 12"
                ' fails. Every occurrence of "12" is replaced, so "1212" becomes "1010".
                result.Score = 0
                ' The "#1" placeholder in message C is replaced by the cell's actual value, so the
                ' user sees what they entered.
                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", wrkRange.Value().ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' All three failure checks passed, so the full score and the well-done message are
            ' set.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_Test_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exFinal
        Finally
            'Libere la memoire pour chaque objet
            wrkBook = Nothing
            wrkSheet = Nothing
            wrkRange = Nothing
            ' Drops the local references on every exit path. The workbook stays open.
            utfCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on the full-score path, because each failing case returns earlier with its
        ' own trace label.
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears down the exercise in this order: close the working file, close other workbooks,
    ''' restore the saved settings, then sweep any files still open in the working and template
    ''' folders. It stops at the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim udtReadyState As ReadyState
            Dim udtCloseReadyState As AssignedUnit.ReadyState

            'Tâches communes
            udtReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Dans le cas des annonces d'erreurs bloquantes 
                If (udtReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    udtCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (udtCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return udtCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'Ferme les classeurs Exel dans le cas ou il est en mode édition
            udtReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' If Excel is still in edit mode, TestComplete stops here and nothing is closed or
            ' restored.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'Ferme le classeur travaillé
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Ferme tous les autre classeurs excel 
            udtReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Other workbooks are closed only after the working file has been closed.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

            'Restore User Parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Ferme les fichiers non fermés 
            udtReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final sweep runs after the settings have been restored, so a failure here leaves
            ' the user's settings already restored.
            If (udtReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return udtReadyState
            End If

        Catch exApp As WindowsApplicationException
            'Permet aux exceptions contenant des traces d'être émises sans traitement supplémentaire.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            'Gestion centralisée des exceptions
            Dim exFinal As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exFinal.ErrorNumber = enuExceptionNumber.AU4x6109_TestComplete_Error
            Trace.TraceError("Error : " & exFinal.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exFinal
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close and restore step above returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
