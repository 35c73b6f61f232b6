' Runs one Excel exercise through the phases of the base assigned-unit model. PreInit checks the
' application, clears Excel processes and saves the user's settings. Init copies the source
' workbook to the working folder and opens it, and InitComplete adds comments, sets the active
' cells and records the sheet layout and the reference text of B33 and C33. PreTest validates the
' learner's workbook and stops at the first non-Ok state, Test grades the formula in A33 of the
' second sheet, and TestComplete closes the files and restores the saved settings. The two fields
' carry state between phases, so PreInit must run before TestComplete and InitComplete before
' PreTest.
Option Strict On
Option Explicit On
Option Infer Off

Imports microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend Class AU4x6701
    Inherits AssignedUnitModel

#Region "Properties"
    ''' <summary>
    ''' PreInit replaces this instance with the settings it saves, and TestComplete hands it back to
    ''' RestoreUserParameters. If PreInit returned early, the initial empty instance is what gets
    ''' restored.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Only InitComplete fills this manager, and PreTest reads it. Nothing in this class clears its
    ''' lists, so running InitComplete twice on the same instance would add each entry twice.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager
#End Region

#Region "Private enum"
    ''' <summary>
    ''' Each phase catch block puts one of these values into
    ''' WindowsApplicationException.ErrorNumber, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6701_PreInit_Error = 12360720
        AU4x6701_Init_Error = 12360721
        AU4x6701_InitComplete_Error = 12360722
        AU4x6701_PreTest_Error = 12360723
        AU4x6701_Test_Error = 12360724
        AU4x6701_TestComplete_Error = 12360725
        AU4x6701_ContentCellsOk_Error = 12361011
    End Enum
#End Region

#Region "Methods Overridables"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType throws if that field holds an
    ''' incompatible object. Elsewhere, Paths(Resources) applies the default member of
    ''' Component.Paths to this value, and its result is used as the working folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes - Communes"

    ''' <summary>
    ''' Pretraitement global de l'unité d'affectation
    ''' - Vérifications 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        ' Exceptions that are already WindowsApplicationException are rethrown unchanged with
        ' Throw, which keeps their error number and stack. Any other exception is wrapped with
        ' this phase's number.
        Try
            Dim result As AssignedUnit.ReadyState

            ' The validity check runs first. A non-Ok state returns before any process is removed
            ' or any setting is saved, so userParameters keeps its initial instance.
            result = My.Component.PreInit.IsValidApplication(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return result
            End If

            'Suppression des processus Excel
            Dim processName As String = Resources.ApplicationProcessName
            ' The AU101 argument starts as Nothing and is passed as such to CommonTasks.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            Call My.Component.PreInit.CommonTasks(processName, au101)

            'Sauvegarde des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_PreInit_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit runs only when every step above succeeded, and its state becomes this
        ' phase's result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Traitement Initial
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Dim folderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim workbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' Describes a single copy from the source path to the working folder. The destination
            ' name read from File_DestinationName_1 is also how PreTest and Init locate the
            ' working file, so both uses must share that key.
            folderInfo = New Client.Plugin.Base.Component.FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths(Resources)

            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            ' Opens the copy just made, not the source, so the learner's changes stay in the
            ' working folder.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            If Not workbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Modification des paramètres utilisateur
            Call My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_Init_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw we

        Finally
            ' The Finally block drops only the local references. The workbook stays open in Excel
            ' for the learner.
            workbook = Nothing
            fileInfo = Nothing
            folderInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Traitement de fin d'initialisation
    ''' - Commentaires, cellules actives et références du classeur
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim worksheet As Worksheet = Nothing
        Dim workbook As Workbook = Nothing
        Dim sheetIndex As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Récupération du document courant
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Création des commentaires
            With workbookManager.CommentCells
                ' Each pair holds an integer key and a cell address. The same CommentCells list is
                ' later handed to IsCommentOK, so the comments created here are what PreTest
                ' checks.
                .Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                .Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            End With
            Call My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            'Activation des cellules
            With workbookManager.ActiveCells
                ' The keys here are not in ascending order (1, 3, 2). The list is passed unchanged
                ' to ActiveCell.
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A29"))
            End With
            Call My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            'Nombre et noms des feuilles du document
            workbookManager.SheetsCount = workbook.Sheets.Count
            For sheetIndex = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(sheetIndex), Worksheet).Name)
            Next

            'Textes de référence des cellules
            worksheet = CType(workbook.Worksheets(2), Worksheet)
            ' Range.Text stores the displayed text of B33 and C33 as it was at setup, keyed by the
            ' cell address.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B33", worksheet.Range("B33").Text.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C33", worksheet.Range("C33").Text.ToString()))

            ' Saving writes the new comments and active cells into the working file on disk.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_InitComplete_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw we

        Finally
            workbook = Nothing
            worksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Traitement de pré test pour vérififer que le travail a été correctement fait par l'apprennant
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim result As AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' The checks run in a fixed order, and each returns its non-Ok state at once. Later checks
        ' can therefore assume that the earlier ones passed; for example, only the workbook
        ' retrieval below supplies the workbook local that the following checks use.
        Try
            ' Traitement de pré test - Référence
            result = My.Component.PreTest.CommonTasks(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification que Excel soit toujours actif
            My.Component.ApplicationManager.Activate()

            'Vérification que l'utilisateur n' est pas en modification de cellule 
            result = My.Component.PreTest.IsInEditMode(Resources)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' Récupération du document 
            result = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If


            'Vérification de la validité du document
            result = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification du nombre de feuilles du document
            result = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification des noms des feuilles du document
            result = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            ' Traitements pré-test 
            ' Feuille de calcul activée
            result = My.Component.PreTest.IsSheetActive(Resources, CType(workbook.Sheets(2), Worksheet))
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification que le contenu du commentaire saisi à l'initialisation est correct
            result = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification que les cellules saisies sont pas vides et valides
            result = My.Component.PreTest.IsEmptyCell(Resources, CType(workbook.Sheets(2), Worksheet), New String() {"B33:C33"})
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification que les cellules saisies sont pas vides et valides
            result = My.Component.PreTest.IsValidCell(Resources, CType(workbook.Sheets(2), Worksheet), New String() {"B33:C33"})
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification que les cellules saisies contiennent des valeurs correctes
            result = My.Component.PreTest.TypeCellsOk(Resources, CType(workbook.Sheets(2), Worksheet), New String() {"B33:C33"}, "String", False)
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérfication que le contenu des cellules ne soient pas vide
            result = Me.ContentCellsOk(Resources, CType(workbook.Sheets(2), Worksheet), New String() {"B33:C33"})
            If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_PreTest_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw we

        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when every check returned Ok, so the base PreTest decides the final state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Tests de la réponse de l'apprenant
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing
        Dim worksheet As Worksheet = Nothing
        Dim cellA33 As Range = Nothing
        Dim common As New Tools.Common

        ' Assigned before any work, so the caller's variable holds a fresh Result even if an
        ' exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Récupération du document courant
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Récupération de la feuille de calcul appropriée de l'exercice
            worksheet = CType(workbook.Sheets(2), Worksheet)
            cellA33 = worksheet.Range("A33")

            ' Mauvaise réponse
            If Not CBool(cellA33.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf common.IsXLCVErr(CType(cellA33, Range)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not cellA33.Value.ToString.ToLower.StartsWith(common.safeSubstring(worksheet.Range("B33").Value.ToString.ToLower, 0, 2)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not cellA33.Value.ToString.StartsWith(common.safeSubstring(worksheet.Range("B33").Value.ToString.ToUpper(), 0, 2)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not cellA33.Value.ToString.EndsWith(common.safeSubstring(worksheet.Range("C33").Value.ToString, 0, 2)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf Not cellA33.Formula.ToString.Contains("B33") Or Not cellA33.Formula.ToString.Contains("C33") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf cellA33.Value.ToString.Length <> 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_Test_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw we

        Finally
            workbook = Nothing
            worksheet = Nothing
            cellA33 = Nothing
            common = Nothing
        End Try

        ' On success, Test returns Ok itself rather than calling the base Test.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Traitement anormal de fin. Il intervient lorsque le guide pédagogique a donné un ordre de fermeture manuellement
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'Tests Pré Requis
            Dim result As AssignedUnit.ReadyState

            'Traitement anomal 
            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les fichiers ouverts
                    Dim result_ As AssignedUnit.ReadyState
                    result_ = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result_.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return result_
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'Vérification que l'utilisateur n' est pas en modification de cellule 
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'Fermeture du fichier de travail
            Call My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'Récupération des paramètres utilisateurs
            Call My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de tous les fichiers ouverts
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_TestComplete_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Methodes - Privates"

    ''' <summary>
    ''' <para>Utilité :</para>
    ''' <para></para>
    ''' <para>Entrées : aucune</para>
    ''' <para>Retour : true s'il n'y a aucune ligne vide, false sinon </para> 
    ''' </summary>
    Private Function ContentCellsOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Worksheet, ByVal refRange() As String) As AssignedUnit.ReadyState
        ' Adds up the lengths of every cell in the given ranges and fails on any cell shorter than
        ' two characters. Both failures return the same warning with ShowDialogAndStartAgain.
        Dim laRange As Range = Nothing
        Dim cell As Range = Nothing
        Dim lenTotal As Integer = 0  ' longueur totale du contenu des cellules testées

        ' The warning content is built once, before the loop, and shared by both failure returns.
        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString(), "ContentCellsOk")

        Try

            With msg
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            'Traite les cellules du intervalle courant
            For Each RangeVal As String In refRange

                laRange = worksheet.Range(RangeVal)

                ' Value.ToString is called on each cell, so an empty cell raises an exception that
                ' is reported with the ContentCellsOk number. PreTest runs IsEmptyCell on the same
                ' range before calling this method.
                For Each cell In laRange

                    ' Test de longueur de la valeur de la cellule
                    lenTotal += cell.Value.ToString.Length

                    ' Example: "a" in B33 stops the loop at once, whatever C33 holds.
                    If (cell.Value.ToString.Length < 2) Then
                        ' La cellule doit contenir 2 caractères minimum
                        TraceHelp.FinTrace(Me.GetType.ToString(), "ContentCellsOk", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                    End If
                Next
            Next

            ' With B33:C33 and both cells at least two characters long, a total of 4 means both
            ' cells hold exactly two characters. "ab" and "cd" give 4 and return the warning,
            ' while "abc" and "cd" give 5 and return Ok.
            If (lenTotal = 4) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "ContentCellsOk", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "ContentCellsOk", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "ContentCellsOk")
            Throw

        Catch ex As Exception
            Dim we As New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue dans la fonction typeCellsOk"}), ex)
            we.ErrorNumber = CInt(Me.enuExceptionNumber.AU4x6701_ContentCellsOk_Error)
            Trace.TraceError("Error : " + we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "ContentCellsOk")
            Throw we
        End Try

    End Function

#End Region


End Class
