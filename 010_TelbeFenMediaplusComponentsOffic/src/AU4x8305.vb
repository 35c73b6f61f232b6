' Grades an Excel exercise in which the user must add one conditional format to K4:K18 on the
' first sheet of a working copy of a source workbook. PreInit checks the application and saves the
' user's settings, Init copies and opens the workbook, and InitComplete prepares it and records a
' snapshot in wbManager before saving: the K4:K18 values, the sheet count and names, and the
' comment and active cells. PreTest compares the open workbook against that snapshot. Test runs
' the format conditions through a chain of private checks, and the first one that fails sets score
' 0 and a message. TestComplete closes the files and puts the saved settings back; InitComplete
' must run before PreTest, and PreInit before TestComplete, because they share the wbManager and
' userParameters fields.
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Ex = Microsoft.Office.Interop.Excel

''' <summary>
''' Each lifecycle override does its own steps first and returns the matching base-class result only
''' when those steps finished without an early return or exception.
''' </summary>
Friend Class AU4x8305
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Settings captured by PreInit and handed to RestoreUserParameters in TestComplete; they stay
    ''' Nothing if PreInit threw before the assignment or never ran.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Snapshot of the prepared workbook, filled in InitComplete and read in PreTest; its lists are
    ''' only ever added to, so running InitComplete twice on one instance would hold each entry
    ''' twice.
    ''' </summary>
    Private wbManager As New WorkbookManager

    ''' <summary>
    ''' One error number for each lifecycle phase and each private check, set on the
    ''' WindowsApplicationException that wraps any other exception raised there, so a logged number
    ''' points to the step that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8305_PreInit_Error = &H3D85812       ' PreInit
        AU4x8305_Init_Error = &H3D85813          ' Init
        AU4x8305_InitComplete_Error = &H3D85814 ' InitComplete
        AU4x8305_PreTest_Error = &H3D85815       ' PreTest
        AU4x8305_Test_Error = &H3D85816          ' Test
        AU4x8305_TestComplete_Error = &H3D85817 ' TestComplete

        AU4x8305_HasFormatConditions_Error = &H3D85818 ' HasFormatCondition
        AU4x8305_HasManyFormatConditions_Error = &H3D85819 ' HasManyFormatConditions
        AU4x8305_HasCorrectFormatConditionType_Error = &H3D8581A ' HasCorrectFormatConditionType
        AU4x8305_HasCorrectFormatCondition_Error = &H3D8581B ' HasCorrectFormatCondition
        AU4x8305_HasUniformFormatCondition_Error = &H3D8581C ' HasUniformFormatCondition
        AU4x8305_IsFormatConditionModified_Error = &H3D8581D  ' IsFormatConditionModified
        AU4x8305_IsFontColorModified_Error = &H3D8581E  ' IsFontColorModified
        AU4x8305_IsBackgroundColorModified_Error = &H3D8581F  ' IsBackgroundColorModified
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Shadows the base member of the same name, so only code reaching this object through AU4x8305
    ''' uses this accessor over pioPaths; it is read as Paths.SourceFilePath, Paths(Resources),
    ''' Paths.WorkingFile and Paths.TemplateFolder.
    ''' </summary>
    Protected Shadows Property [Paths] As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' A non-Ok state from the application check is returned at once, before the shared tasks run
    ''' and before any user settings are saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Verification que l'application est au bon niveaux 
            Dim ri As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If ri.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ri
            End If

            'traitement partagé entre les AU de la version
            Dim stAppProcessName As String = Resources.ApplicationProcessName
            Dim objAu As My.Component.PreInit.AU101 = Nothing
            ' objAu starts as Nothing and is not read again in this method after this call.
            My.Component.PreInit.CommonTasks(stAppProcessName, objAu)

            ' on sauvegarde les paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin type pass through unchanged once the trace is
            ' closed, so they keep their own error numbers; each phase and check method in this
            ' class uses this same pair of catches.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and this phase's number, logged
            ' as a trace error and thrown in place of the original, which stays as the inner
            ' exception.
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fiFile As PluginComponent.FileInfos
        Try
            ' File_SourceName_1 is copied from SourceFilePath into the folder given by
            ' Paths(Resources) under the name File_DestinationName_1, so the user works on a copy
            ' and the source file is only read.
            Dim foFolders As New PluginComponent.FolderInfos With {
                .[SourceFolder] = Paths.SourceFilePath,
                .[DestinationFolder] = Paths(Resources)
            }
            ' copier le fichier source vers la copie modifiable
            fiFile = New PluginComponent.FileInfos(
                             Resources.GetStringValue("File_SourceName_1"),
                             Resources.GetStringValue("File_DestinationName_1"))
            foFolders.FileInfosList.Add(fiFile)
            ' FileCopy gets the folder pair together with its one-entry file list, so every file
            ' to be copied has to be in FileInfosList before this call.
            PluginComponent.FileSystem.FileCopy(foFolders)

            ' ouvrir le fichier à modifier
            Dim workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            'Windows9.tentative synchro agrandir excel
            If workbook IsNot Nothing Then
                ' Maximizes whichever window Excel reports as active, which after Activate belongs
                ' to the workbook just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Ex.XlWindowState.xlMaximized
            End If

            ' vous pouvez réaliser les traitement complémentaire après le ouvrir puis quitter
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_Init_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waex
        Finally
            ' The Finally clears the local on every exit, including the paths that rethrow.
            fiFile = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim Book As Ex.Workbook = Nothing
        Dim Sheet As Ex.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Works on the active workbook, which Init left as the working copy: N22 is registered and
        ' given a comment, G1 is registered and made the active cell, then the K4:K18 values, the
        ' sheet count and the sheet names are recorded for PreTest.
        Try

            ' Ouvrir le classeur Excel
            Book = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' ajouter les cellules à sauvegarder
            wbManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))

            ' ajouter un commentaire dans la cellule
            My.Component.InitComplete.CreateComment(Resources, Book, wbManager.CommentCells)
            ' ajouter la cellule active a sauvegarder
            wbManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G1"))
            ' activer la cellule g1 pour qu'elle soit visible à l'ouverture du fichier
            My.Component.InitComplete.ActiveCell(Resources, Book, wbManager.ActiveCells)
            ' ajouter la cellule à sauvegarder
            Sheet = Book.Sheets(1)
            Dim counter As Integer
            For counter = 4 To 18
                ' PreTest passes these pairs to HasModifiedCells as numeric values, so a cell
                ' holding 120 here is compared against the number 120 later.
                wbManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("K" & counter, Convert.ToDouble(Sheet.Range("K" & counter).Value)))
            Next
            ' remonter à la cellule g1

            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(ToRight:=6)

            ' pensez à sauvegarder vos données
            wbManager.SheetsCount = Book.Sheets.Count

            ' Names are collected in index order 1 to Count, the same order in which
            ' IsSheetsNameOK receives them.
            Dim index As Integer
            For index = 1 To Book.Sheets.Count
                wbManager.SheetsNames.Add(CType(Book.Sheets(index), Ex.Worksheet).Name)
            Next

            ' Saving writes the comment and the active cell into the working copy, so the file the
            ' user opens already shows them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex
        Finally
            ' The Finally drops the workbook reference on every exit, including the rethrow paths.
            Book = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the readiness checks in a fixed order and returns the first non-Ok state unchanged
    ''' after closing the trace, so each later check runs only when every earlier one passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim book As Ex.Workbook = Nothing
        Dim returnvalue As AssignedUnit.ReadyState

        'Traces permettant de vérifier l'entrée de la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' méthodes supplémentaires communes à plusieurs UT
            returnvalue = My.Component.PreTest.CommonTasks(Resources)
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' s'assurer que l'utilisateur passera au premier plan
            My.Component.ApplicationManager.Activate()

            ' vérifier qu'on est en mode édition
            returnvalue = My.Component.PreTest.IsInEditMode(Resources)
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' vérifier que le workbook existe et que le classeur traité est bien le bon
            returnvalue = My.Component.PreTest.GetWorkBook(Resources, book, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The only call that receives book before the checks below read it is GetWorkBook, and
            ' those checks run only when it returned Ok.
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' vérifier que l'onglet est bien visible
            returnvalue = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' vérifier que l'onglet traité est bien actif
            returnvalue = My.Component.PreTest.IsWorkBookActive(Resources, book)
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' Vérifier que le fichier contient le bon nombre de feuilles
            returnvalue = My.Component.PreTest.IsSheetNumberOK(Resources, book, wbManager.SheetsCount)
            ' Compares the book with the sheet count recorded in InitComplete, so a sheet added or
            ' deleted by the user is caught before grading.
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' Vérifier que le nom des feuilles du fichier correspond au modèle
            returnvalue = My.Component.PreTest.IsSheetsNameOK(Resources, book, wbManager.SheetsNames)
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' Vérifier si les cellules modifier sont autorisés 
            returnvalue = My.Component.PreTest.IsValidCell(Resources, CType(book.Sheets(1), Ex.Worksheet), New String() {"K4:K18"})
            ' Only K4:K18 on the first sheet is passed as the allowed range, the same range that
            ' Test grades.
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' rechercher si la cellule a bien été modifiée
            returnvalue = My.Component.PreTest.HasModifiedCells(Resources, CType(book.Sheets(1), Ex.Worksheet), wbManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            ' Compares the current K4:K18 values with the snapshot taken in InitComplete, as
            ' numbers.
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

            ' verifier que le commentaire dans la cellule est vide
            returnvalue = My.Component.PreTest.IsCommentOK(Resources, book, wbManager.CommentCells)
            ' Uses the N22 entry registered in InitComplete; as the last check it runs only when
            ' every earlier check returned Ok.
            If returnvalue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnvalue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex
        Finally
            book = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the conditional formatting of K4:K18 on the first sheet: the first failing check sets
    ''' score 0 and a message from Resources, otherwise the score is 100 with HtmlWellDone. A wrong
    ''' answer is still returned as an Ok state, so the caller can tell a graded result apart from a
    ''' failure to run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workbook As Ex.Workbook = Nothing
        Dim range As Ex.Range = Nothing
        Dim commonTools As Tools.Common = New Tools.Common()
        Dim returnValue As AssignedUnit.ReadyState

        ' result is replaced with a new object first, so whatever the caller passed in is dropped.
        result = New Interfaces.AssignedUnit.Result()
        ' The workbook is read before the Try, so an exception here is not wrapped with the Test
        ' number.
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Each check below loops over the 15 cells of this range; all of them except
            ' HasFormatConditions and HasManyFormatConditions read FormatConditions.Item(1).
            range = CType(workbook.Sheets(1), Ex.Worksheet).Range("K4:K18")

            ' vérifier que la cellule contient une mise en fomat conditionnelle
            If Not (HasFormatConditions(range)) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Verifier qu'il y a une seule mise en forme conditionnelle dans la cellule
            If HasManyFormatConditions(range) Then
                ' This branch means some cell has two or more conditions; past it every cell has
                ' exactly one, so Item(1) in the later checks is that cell's only condition.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que c'est une mise e format basée sur une cellule
            If Not HasCorrectFormatConditionType(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' verifier que la condition porte sur une valeur supérieure à 130
            If Not HasCorrectFormatCondition(range) Then
                ' A wrong condition type and a wrong operator or value both lead to the same
                ' Html_Response_C message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que la mise en forme est identique dans toutes les cellules
            If Not HasUniformFormatCondition(range) Then
                ' Past this point every cell shares K4's condition font and interior colours, so
                ' the colour checks below see the same colours in each cell.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que la condition est respecter
            If Not IsFormatConditionModified(range) Then
                ' This fails only when a cell keeps font colour 393372, interior colour 0 and no
                ' pattern all together; changing any one of them gets past it, and the next two
                ' checks then look at font and background separately.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Verifier que la couleur de la police a été modifié

            If Not IsFontColorModified(range) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que la couleur de la cellule a été modifiée
            If Not IsBackgroundColorModified(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all seven checks passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_Test_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waex
        Finally
            ' The Finally drops the COM references on every exit, including the early returns
            ' inside the Try.
            workbook = Nothing
            range = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' méthodes supplémentaires communes à plusieurs UT
            Dim returnValue = My.Component.TestComplete.CommonTasks(Resources)
            ' Any CommonTasks state other than Ok ends the method here; a None state first closes
            ' all files in the Paths(Resources) and TemplateFolder folders, and if that close is
            ' not Ok its state is returned instead of None.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' on ferme tous les fichiers qui sont ouverts dans l'environnement Excel
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' vérifier qu'on est en mode édition
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            ' The edit-mode check from PreTest is reused, so no file is closed unless it passes.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' fermeture du fichier à modifier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' fermeture des fichiers source
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state here returns before RestoreUserParameters, so the saved settings are
            ' put back only after the other files closed.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' on restitue les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' on ferme tous les fichiers qui sont ouverts dans l'environnement Excel
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This last close step runs after the settings are restored; a non-Ok state from it is
            ' returned and the base TestComplete is skipped.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", waex.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        wbManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Checks the cells one at a time and returns False at the first cell with no condition, so a
    ''' rule applied to K4:K17 only fails on K18; True means every cell has at least one condition.
    ''' </summary>
    Private Function HasFormatConditions(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasFormatConditions")
        Try
            For Each oCell In range
                ' vérifier que la cellule contient une mise en fomat conditionnelle
                If DirectCast(oCell, Ex.Range).FormatConditions.Count = 0 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions", "False")
                    Return False
                End If
            Next


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasFormatConditions du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_HasFormatConditions_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasFormatConditions", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first cell with two or more conditions; for example, two rules
    ''' overlapping on K10 give a Count of 2 there. False means no cell has more than one.
    ''' </summary>
    Private Function HasManyFormatConditions(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasManyFormatConditions")
        Try

            For Each oCell In range
                If DirectCast(oCell, Ex.Range).FormatConditions.Count > 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions", "True")
                    Return True
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasManyFormatConditions du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_HasManyFormatConditions_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasManyFormatConditions", "False")

        Return False
    End Function

    ''' <summary>
    ''' Reads the first condition's Type through late-bound InvokeMember calls on the COM objects
    ''' and returns False at the first cell whose Type is not 1; any exception from these calls is
    ''' wrapped with this method's number.
    ''' </summary>
    Private Function HasCorrectFormatConditionType(range As Ex.Range) As Boolean
        Dim formats As Ex.FormatConditions = Nothing
        Dim item As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")

        Try

            For Each oCell In range
                formats = CType(oCell, Ex.Range).FormatConditions
                ' Item is invoked with index 1, the first condition in the cell's collection,
                ' which the earlier checks in Test leave as the only one.
                item = formats.GetType().InvokeMember("Item", Reflection.BindingFlags.InvokeMethod, Nothing, formats, New Object() {1})
                If CInt(item.GetType().InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, item, New Object() {})) <> 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatConditionType du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_HasCorrectFormatConditionType_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw waex
        Finally
            formats = Nothing
            item = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns False at the first cell whose first condition does not use the greater-than operator
    ''' or whose Formula1 text differs; Or does not short-circuit, so both properties are read for
    ''' every cell it visits.
    ''' </summary>
    Private Function HasCorrectFormatCondition(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormatCondition")

        Try

            For Each oCell In range
                Dim formatcondition As Ex.FormatCondition = CType(oCell, Ex.Range).FormatConditions.Item(1)
                ' Formula1 is compared as exact text, so only a condition
                ' that reads "=130" passes. A cell reference or any other form of the value fails.
                If (formatcondition.Operator <> Ex.XlFormatConditionOperator.xlGreater) Or (formatcondition.Formula1 <> "=130") Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "False")
                    Return False
                Else
                    formatcondition = Nothing
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatCondition du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_HasCorrectFormatCondition_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "True")

        Return True
    End Function

    ''' <summary>
    ''' Uses K4 as the reference: its condition's font and interior colours are stored, and every
    ''' other cell must match both. This relies on For Each visiting K4 first, which holds because
    ''' the range is a single column starting at K4; for example, a K4 font colour of 255 against 0
    ''' on K9 gives False.
    ''' </summary>
    Private Function HasUniformFormatCondition(range As Ex.Range) As Boolean
        Dim firstcell As Ex.Range = Nothing
        Dim firstCellValue As String = String.Empty
        Dim firstcellFontColor As Integer
        Dim firstcellinteriorcolor As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasUniformFormatCondition")

        Try

            For Each oCell As Ex.Range In range
                Dim formatcondition As Ex.FormatCondition = oCell.FormatConditions.Item(1)
                ' Any exception while reading or converting the colours, such as a colour that
                ' cannot be cast to Integer, is treated as not uniform and returns False instead
                ' of being wrapped.
                Try
                    ' Range.Address returns the absolute form by default, so K4 is matched as
                    ' "$K$4".
                    If (oCell.Address = "$K$4") Then
                        firstcellFontColor = CType(formatcondition.Font.Color, Integer)
                        firstcellinteriorcolor = CType(formatcondition.Interior.Color, Integer)
                    Else
                        If (CType(formatcondition.Font.Color, Integer) <> firstcellFontColor) Or (CType(formatcondition.Interior.Color, Integer) <> firstcellinteriorcolor) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "False")
                            Return False
                        End If
                    End If
                Catch ex As Exception
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "False")
                    Return False
                End Try

                formatcondition = Nothing
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasUniformFormatCondition du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_HasUniformFormatCondition_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw waex
        Finally
            firstcell = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns False at the first cell whose condition still shows all three together: font colour
    ''' 393372, interior colour 0 and a DBNull pattern. A cell with font 393372, interior 0 and a
    ''' pattern set lets the loop go on, so True means no cell keeps the full combination.
    ''' </summary>
    Private Function IsFormatConditionModified(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFormatConditionModified")

        Try


            For Each oCell In range
                Dim formatcondition As Ex.FormatCondition = CType(oCell, Ex.Range).FormatConditions.Item(1)

                ' And does not short-circuit, so all three properties are read for each cell, and
                ' a colour that cannot be cast to Integer throws into the outer catch.
                If (CType(formatcondition.Font.Color, Integer) = 393372) And (CType(formatcondition.Interior.Color,
                    Integer) = 0) And (DBNull.Value.Equals(formatcondition.Interior.Pattern)) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified", "False")
                    Return False
                End If
                formatcondition = Nothing

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsFormatConditionModified du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_IsFormatConditionModified_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsFormatConditionModified", "True")

        Return True
    End Function

    ''' <summary>
    ''' Returns True at the first cell whose condition font colour is not 393372 and False only when
    ''' every cell keeps it; after HasUniformFormatCondition all cells share K4's font colour, so in
    ''' Test the result depends on K4 alone.
    ''' </summary>
    Private Function IsFontColorModified(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFontColorModified")
        Try


            For Each oCell In range
                If CInt(CType(CType(oCell, Ex.Range).FormatConditions.Item(1), Ex.FormatCondition).Font.Color) <> 393372 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified", "True")
                    Return True
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsFontColorModified du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_IsFontColorModified_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsFontColorModified", "False")

        Return False
    End Function

    ''' <summary>
    ''' Returns True at the first cell whose condition interior colour is not zero, or whose colour
    ''' is 0 but whose Interior.Pattern is not DBNull; False means every cell has colour 0 and a
    ''' DBNull pattern.
    ''' </summary>
    Private Function IsBackgroundColorModified(range As Ex.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsBackgroundColorModified")

        Try

            For Each oCell In range
                Dim formatcondition As Ex.FormatCondition = CType(oCell, Ex.Range).FormatConditions.Item(1)
                ' CType to Integer throws if the colour is DBNull, and the outer catch wraps that
                ' with this method's number.
                If CType(formatcondition.Interior.Color, Integer) <> 0 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "True")
                    Return True
                Else
                    ' With colour 0, a set pattern alone still counts as a changed background, so
                    ' colour 0 with any non-DBNull pattern returns True.
                    If Not DBNull.Value.Equals(formatcondition.Interior.Pattern) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "True")
                        Return True
                    End If
                End If
                formatcondition = Nothing
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified")
            Throw
        Catch ex As Exception
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsBackgroundColorModified du point : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8305_IsBackgroundColorModified_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified")
            Throw waex
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsBackgroundColorModified", "False")

        Return False
    End Function

End Class
