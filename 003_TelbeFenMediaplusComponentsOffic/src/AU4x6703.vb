' Runs one graded Excel exercise through six phases: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks the application and saves the user's parameters. Init copies
' the exercise workbook into the working folder and opens it. InitComplete adds comments and
' active cells and records the sheet count and names in workbookManager, which PreTest later
' checks against before Test scores cell B2 against B1. TestComplete closes the files and restores
' the parameters PreInit saved, so the phases must run in this order on the same instance.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnitCommon
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
''' <summary>
''' Each phase returns the first non-Ok ReadyState it meets and calls the matching base method only
''' when every step succeeds.
''' </summary>
Friend Class AU4x6703
Inherits AssignedUnitModel

#Region " Enumérations "

''' <summary>
''' Each phase's generic catch puts one of these values on the WindowsApplicationException it
''' throws, so a logged error number identifies the failing phase.
''' </summary>
Private Enum enuExceptionNumber
    ''' <summary>
    ''' Une erreur est survenue durant la phase de pré - initialisation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_PreInit_Error = 12360732
    ''' <summary>
    ''' Une erreur est survenue durant la phase d'initialisation de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_Init_Error = 12360733
    ''' <summary>
    ''' Une erreur est survenue durant la phase d'initialisation complete de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_InitComplete_Error = 12360734
    ''' <summary>
    ''' Une erreur est survenue durant la phase du pretest de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_PreTest_Error = 12360735
    ''' <summary>
    ''' Une erreur est survenue durant la phase du test de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_Test_Error = 12360736
    ''' <summary>
    ''' Une erreur est survenue durant la phase de l'underinit de la classe
    ''' </summary>
    ''' <remarks></remarks>
    AU4x6703_TestComplete_Error = 12360737
End Enum

#End Region

#Region " Proprietes "

#Region " Membres hérités "

#Region " Publiques "

#Region " NotOverridable "

#End Region

#Region " Overridable "

''' <summary>
''' Each call builds a Guid with the parameterless constructor, so every call returns an equal
''' value.
''' </summary>
Public Overrides ReadOnly Property Guid() As System.Guid
    Get
        Return New System.Guid()
    End Get
End Property 'Guid

#End Region

#End Region

#Region " Protegées "

''' <summary>
''' Exposes the base-class field pioPaths as Paths; Init, PreTest and TestComplete read the source,
''' working, destination and template locations through it.
''' </summary>
Protected Property Paths() As Paths
    Get
        ' CType leaves Nothing as Nothing but throws InvalidCastException if pioPaths holds an
        ' object that is not a Paths.
        Return CType(pioPaths, Paths)
    End Get
    Set(ByVal value As Paths)
        pioPaths = value
    End Set
End Property 'Paths
#End Region

#End Region

#Region " Membres propres "

#Region " Publiques "

#End Region

#Region " Protegées "

#End Region

#Region " Privées "

''' <summary>
''' Filled only at the end of a successful PreInit and handed back in TestComplete; if PreInit
''' stopped early or failed, TestComplete passes Nothing.
''' </summary>
Private userParameters As UserParameters
''' <summary>
''' Created with the instance and filled by InitComplete; PreTest compares the live workbook against
''' these lists and counts. Nothing in this class clears them, so each InitComplete call appends to
''' what is already there.
''' </summary>
Private workbookManager As WorkbookManager = New WorkbookManager

#End Region

#End Region

#End Region

#Region " Methodes "

#Region " Membres hérités "

#Region " Publiques "

#Region " NotOverridable "

#End Region

#Region " Overridable "

''' <summary>
''' When IsValidApplication reports a state other than Ok, that state is returned as is. In that
''' case CommonTasks does not run and the user parameters are not saved.
''' </summary>
Public Overrides Function PreInit() As AssignedUnit.ReadyState

    DebutTrace(Me.GetType.ToString, "PreInit")
    Try

        Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreInit")
            Return readyState
        End If

        Dim foregroundProcess As String = Me.Resources.ApplicationProcessName
        Dim au101 As My.Component.PreInit.AU101 = Nothing

        My.Component.PreInit.CommonTasks(
            foregroundProcess,
            au101)
        ' The parameters are saved before any workbook is copied or opened, so that TestComplete
        ' can restore them.
        userParameters = My.Component.PreInit.SaveUserParameters()
    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "PreInit")
        Throw
    Catch ex As Exception
        ' Exceptions that are already WindowsApplicationException were rethrown by the catch
        ' above, so only other exceptions get wrapped here, logged and tagged with the PreInit
        ' number. Every phase below uses the same pattern.
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_PreInit_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "PreInit")
        Throw wae
    End Try

    FinTrace(Me.GetType.ToString, "PreInit")
    ' The base PreInit is reached only after validation, the common tasks and the parameter save
    ' have all succeeded, and its state is what the caller gets.
    Return MyBase.PreInit()

End Function 'Preinit

''' <summary>
''' Copies the exercise file, then opens the copy from the working path. The resource
''' File_DestinationName_1 names both the copy and the file PreTest looks for, so the two uses must
''' stay in step.
''' </summary>
Public Overrides Function Init() As AssignedUnit.ReadyState

    Dim fileInfos1 As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
    Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    DebutTrace(Me.GetType.ToString, "Init")
    Try

        ' One FolderInfos pairs the source folder with the destination Paths(Me.Resources) that
        ' FinalTasks and TestComplete use later.
        folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' preparation de l'objet de copy de fichiers
        ' initialisation des chemins de copy
        ' dossier source 	
        folderInfos.SourceFolder = Paths.SourceFilePath
        ' dossier de destination
        folderInfos.DestinationFolder = Paths(Me.Resources)

        ' preparation de l'objet de copy de fichiers
        ' initialisation de la collection des fichiers à copier
        fileInfos1 = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(
            Me.Resources.GetStringValue("File_SourceName_1"),
            Me.Resources.GetStringValue("File_DestinationName_1")
            )
        ' Only this one pair is added, so FileCopy copies a single file.
        folderInfos.FileInfosList.Add(fileInfos1)

        ' Copy du fichier source
        TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

        ' recuperation des instances des classe d'application
        ' parametrage par recherche du chemin du fichier dans differentes
        ' localisations possibles (working(mediaroot), template, templatesharedread, templatesharedwrite)
        ' (voir doc Paths_Help)
        workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

        ' active instance office
        workbook.Activate()

        ' maximise la fenetre active de l'application
        If workbook IsNot Nothing Then
            ' Maximizes the application's active window, which Activate has just made the exercise
            ' workbook's window.
            My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
        End If

        ' opérations de finalisation sur l'initialisation de la classe
        ' (voir doc : FinalTasks)
        My.Component.Init.FinalTasks(
            Paths(Me.Resources)
        )

    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "Init")
        Throw
    Catch ex As Exception
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_Init_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "Init")
        Throw wae
    Finally
        ' Runs on success and on failure, and only drops these local references.
        workbook = Nothing
        fileInfos1 = Nothing
        folderInfos = Nothing
    End Try

    FinTrace(Me.GetType.ToString, "Init")
    ' The base Init runs only after the copy, the open and FinalTasks have all succeeded.
    Return MyBase.Init()

End Function 'Init

''' <summary>
''' Works on ActiveWorkbook, so it depends on Init having opened and activated the copied workbook.
''' </summary>
Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    DebutTrace(Me.GetType.ToString, "InitComplete")
    Try
        Dim indice As Integer
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'PARAMETRAGE MANUEL : ajouter les cellules commentées, les cellules et feuilles actives et
        ' compléter le numéro de réponse attendu. ( Exercice 01 )
        workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
        ' Each pair joins an Integer to a cell address. The same list goes to CreateComment here
        ' and to IsCommentOK in PreTest, so editing an entry changes both the comment that is
        ' placed and the check that is made.
        workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
        workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))

        My.Component.InitComplete.CreateComment(
            Me.Resources,
            workbook,
            workbookManager.CommentCells)

        ' The list is passed to ActiveCell in the order given (3, 2, 1). Later, PreTest requires
        ' the first sheet to be the active one.
        workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
        workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A80"))
        workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

        My.Component.InitComplete.ActiveCell(
            Me.Resources,
            workbook,
            workbookManager.ActiveCells)


        ' comptage et enregistrement des feuilles du workbook
        workbookManager.SheetsCount = workbook.Sheets.Count
        ' Excel's Sheets collection is 1-based, so a workbook with three sheets gives SheetsCount
        ' 3 and three names in tab order. A non-worksheet sheet fails the CType and is rethrown
        ' with the InitComplete number.
        For indice = 1 To workbook.Sheets.Count
            workbookManager.SheetsNames.Add(CType(workbook.Sheets(indice), Microsoft.Office.Interop.Excel.Worksheet).Name)
        Next
        ' fin PARAMETRAGE MANUEL

        My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "InitComplete")
        Throw
    Catch ex As Exception
        ' The message text matches Init's, but the error number set next tells the two phases
        ' apart.
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_InitComplete_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "InitComplete")
        Throw wae
    Finally
        workbook = Nothing
    End Try

    FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()
End Function 'InitComplete

''' <summary>
''' Runs the checks in a fixed order and returns the first non-Ok state it meets. The checks after
''' GetWorkBook use the workbook variable passed to that call, and that variable is Nothing before
''' it.
''' </summary>
Public Overrides Function PreTest() As AssignedUnit.ReadyState
    Dim readyState As AssignedUnit.ReadyState
    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    DebutTrace(Me.GetType.ToString, "PreTest")
    Try
        readyState = My.Component.PreTest.CommonTasks(Me.Resources)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        ' The application is activated before the edit-mode check and before any workbook lookup.
        My.Component.ApplicationManager.Activate()

        readyState = My.Component.PreTest.IsInEditMode(Me.Resources)

        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        readyState = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)

        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)

        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        ' Controle du nombre de feuilles
        readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, workbookManager.SheetsCount)
        ' SheetsCount and SheetsNames were recorded by InitComplete. Adding, removing or renaming
        ' a sheet makes these checks stop the phase before Test runs.
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        ' Controle des noms des feuilles
        readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, workbookManager.SheetsNames)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        'Vérification que la feuille à examiner est la feuille active
        ' Controle placement sur la feuille 1
        readyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
        ' Test reads only the first sheet, so that sheet must be the active one.
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        ' verification de la presence des commentaires sur les cellules
        ' verification de la présence du commentaire dans toutes les cellules autorisées
        ' (voir doc IsCommentOK) Cellules concernées : D8,K84,G21
        readyState = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, workbookManager.CommentCells)
        ' Checks the comment cells that InitComplete recorded, the same list it used to create the
        ' comments.
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If


        ' B1 must be non-empty, valid and of DateTime type, because Test converts B1's value with
        ' CType to DateTime and adds days to it; any other content would make that conversion
        ' throw.
        readyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "B1")
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        'vérification que la formule de la cellule B1 ssoit valide
        readyState = My.Component.PreTest.IsValidCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "B1")
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If

        'vérification que la cellule B1 est de type "DateTime"
        readyState = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B1"}, "DateTime", False)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "PreTest")
            Return readyState
        End If


    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "PreTest")
        Throw
    Catch ex As Exception
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_PreTest_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "PreTest")
        Throw wae
    Finally
        ' Drops the local reference whether the checks passed, returned early or threw.
        workbook = Nothing
    End Try

    FinTrace(Me.GetType.ToString, "PreTest")
    ' The base PreTest runs only when every check above returned Ok.
    Return MyBase.PreTest()

End Function 'PreTest

''' <summary>
''' result is replaced with a new Result before any work, so the caller never sees an earlier score.
''' Every graded outcome, whether 0 or 100, returns Ok; only exceptions leave the phase in another
''' way.
''' </summary>
Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
    Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim rgVariable As Microsoft.Office.Interop.Excel.Range = Nothing
    Dim util As New Tools.Common
    result = New AssignedUnit.Result
    DebutTrace(Me.GetType.ToString, "Test")
    Try

        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' Only B2 on the first sheet is graded, with B1 on the same sheet as its reference.
        oSheet = CType(workbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
        rgVariable = oSheet.Range("B2")

        ' B2 must hold a formula. A constant typed in by hand scores 0 with response A, even if
        ' its value is the right date.
        If Not CBool(rgVariable.HasFormula) Then
            ' Variable non renseignée.
            result.Score = 0
            result.Message = Me.Resources.GetStringValue("Html_Response_A")
            FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        ' Vérification que la formule entrée ne retourne pas d'erreurs.
        If (util.IsXLCVErr(rgVariable)) Then
            ' Erreur avec la syntaxe de la variable.
            result.Score = 0
            ' Both error checks below lead to the same response B with a score of 0.
            result.Message = Me.Resources.GetStringValue("Html_Response_B")
            FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        If util.IsErrorValue(rgVariable) Then
            ' Erreur avec la syntaxe de la variable.
            result.Score = 0
            result.Message = Me.Resources.GetStringValue("Html_Response_B")
            FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        ' The empty Then branch means "correct": B2's value must be a DateTime equal to B1 plus
        ' exactly 78 days, with the full DateTime compared, including time of day. AndAlso stops a
        ' non-DateTime B2 before the CType, and B1's conversion relies on PreTest's TypeCellsOk
        ' check.
        If ((TypeOf rgVariable.Value Is DateTime) AndAlso (CType(rgVariable.Value, DateTime) = CType(oSheet.Range("B1").Value, DateTime).AddDays(78))) Then
        Else
            ' La valeur du résultat n'est pas bonne.
            result.Score = 0
            result.Message = Me.Resources.GetStringValue("Html_Response_C")
            FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        End If

        ' Reached only when B2 passes the formula, error and value checks, giving full marks with
        ' the shared well-done message.
        result.Score = 100
        result.Message = Me.Resources.HtmlWellDone

    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "Test")
        Throw
    Catch ex As Exception
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_Test_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "Test")
        Throw wae
    Finally
        ' Drops every local reference, including the helper, on every way out of the phase.
        workbook = Nothing
        oSheet = Nothing
        rgVariable = Nothing
        util = Nothing
    End Try

    ' Only the scoring path to 100 reaches this trace with "Ok"; each score of 0 traced its
    ' response key before returning.
    FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

End Function 'Test

''' <summary>
''' Undoes the run: closes the working workbook and other files, restores user parameters and closes
''' files in the working and template folders. Any non-Ok step returns at once and skips the steps
''' after it, including the parameter restore.
''' </summary>
Public Overrides Function TestComplete() As AssignedUnit.ReadyState


    DebutTrace(Me.GetType.ToString, "TestComplete")
    Try

        Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                ' A None state from CommonTasks still triggers the folder cleanup. A failed
                ' cleanup state takes priority; otherwise None is returned. Other non-Ok states
                ' are returned without cleanup.
                Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                    Paths(Me.Resources),
                    Paths.TemplateFolder(Resources),
                    Me.Resources
                    )
                If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "TestComplete")
                    Return closeState
                End If
            End If
            FinTrace(Me.GetType.ToString, "TestComplete")
            Return readyState
        End If

        readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "TestComplete")
            Return readyState
        End If

        ' The result of CloseWorkingFile is not checked, so a failure here does not stop the later
        ' steps.
        My.Component.TestComplete.CloseWorkingFile(
            Me.Resources,
            1,
            True
        )

        readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "TestComplete")
            Return readyState
        End If

        ' Gives back the parameters saved in PreInit, after the exercise files are closed and
        ' before the final folder cleanup.
        My.Component.TestComplete.RestoreUserParameters(
            userParameters
        )

        ' Runs the same folder cleanup as the None branch above, this time after a normal close.
        readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(
            Paths(Me.Resources),
            Paths.TemplateFolder(Resources),
            Me.Resources
            )
        If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
            FinTrace(Me.GetType.ToString, "TestComplete")
            Return readyState
        End If

    Catch ex As WindowsApplicationException
        FinTrace(Me.GetType.ToString, "TestComplete")
        Throw
    Catch ex As Exception
        Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
        wae.ErrorNumber = enuExceptionNumber.AU4x6703_TestComplete_Error
        Trace.TraceError("Error : " & wae.ToString)
        FinTrace(Me.GetType.ToString, "TestComplete")
        Throw wae
    End Try

    FinTrace(Me.GetType.ToString, "TestComplete")
    ' The base TestComplete is reached only after the restore and the cleanup have both succeeded.
    Return MyBase.TestComplete()

End Function 'TestComplete

#End Region

#End Region

#Region " Protegées "

#Region " NotOverridable "

#End Region

#Region " Overridable "

#End Region

#End Region

#Region " Privées "

#End Region

#End Region

#Region " Membres propres "

#Region " Publiques "

#End Region

#Region " Protegées "

#End Region

#Region " Privées "

#End Region

#End Region


#End Region

End Class 'AU4x6703
