' Runs one graded Excel exercise as a sequence of lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the application and saves the user's Excel
' settings. Init copies the source workbook into the working folder and opens it. InitComplete
' writes comments and active cells, then records the sheet count and names in workbookManager,
' which PreTest compares against the learner's workbook. Test scores whether a named style covers
' exactly H12:I12 on the first sheet, and TestComplete closes the files, restores the settings and
' cleans the folders.
Imports MICROSOFT_OFFICE = Microsoft.Office.Core.MsoTriState
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' Définition de la classe AU4x6211 et ces initialisations
''' </summary>
Friend Class AU4x6211
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Création d'une énumeration pour les constantes des numéros d'erreur
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own error number, so a wrapped exception in the trace log shows which
        ''' phase failed; the numbers run consecutively from PreInit to oRangeStyleCorrect.
        ''' </summary>
        AU4x6211_PreInit_Error = 12360376
        AU4x6211_Init_Error = 12360377
        AU4x6211_InitComplete_Error = 12360378
        AU4x6211_PreTest_Error = 12360379
        AU4x6211_Test_Error = 12360380
        AU4x6211_TestComplete_Error = 12360381
        AU4x6211_oRangeStyleCorrect_Error = 12360382
    End Enum

    ''' <summary>
    ''' Retourne le guid de l'entité
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' A new Guid is built on every call, but always from the same literal, so the unit
            ' keeps a fixed identity.
            Return New Guid("D122876C-bbc5-485d-A916-b5c8192b4bec")
        End Get
    End Property

    ''' <summary>
    ''' Propriétés utiles pour la recuperation des chemins
    ''' </summary>
    Protected Shadows Property Paths() As Excel.Component.Paths
        Get
            ' Reads the base-class field pioPaths as the Excel-specific Paths type. Shadows hides
            ' the base property, so code in this class gets the Excel members such as WorkingFile
            ' and TemplateFolder.
            Return CType(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            ' The setter writes the same base field, so the base class and this class share one
            ' Paths instance.
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled at the end of a successful PreInit and handed back to RestoreUserParameters in
    ''' TestComplete. If PreInit returns early it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete and read by PreTest. TestComplete sets it to Nothing once it
    ''' has got through, so this instance cannot run those steps again afterwards.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each exit path below calls FinTrace, so every DebutTrace entry in the log has a matching
        ' end.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim oReadyState As AssignedUnit.ReadyState

            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state from the application check is returned as is. The user settings are
            ' then not saved and MyBase.PreInit is not called.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            Dim sApplicationProcessName As String = Resources.ApplicationProcessName

            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            ' AU101 is passed in as Nothing together with the Excel process name taken from
            ' Resources.
            My.Component.PreInit.CommonTasks(sApplicationProcessName, AU101)

            ' Sauvegarde des paramètres utilisateur d'Excel
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown unchanged,
            ' keeping its own ErrorNumber. Any other exception is wrapped below with this phase's
            ' number and logged.
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_PreInit_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exApp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Initialisation de l'unité
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oFileInfos As Base.Component.FileInfos
        Dim oFolderInfos As Base.Component.FolderInfos
        Dim oOriginalWb As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copie de la source de l'exercice dans le répertoire du stagiaire
            oFolderInfos = New Base.Component.FolderInfos
            ' The file is copied from SourceFilePath into the folder returned by the default
            ' Paths(Resources) member. Open below reads that copy, so the copy must come first.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)

            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. PreTest rebuilds the same destination path to find the
            ' workbook again.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Appel fonction de copie
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Fichier excel
            oOriginalWb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activation WorkBook
            oOriginalWb.Activate()

            ' Si le classeur est ouvert, agrandissement
            If Not (oOriginalWb Is Nothing) Then
                ' After Activate the active window belongs to the workbook just opened, so the
                ' opened copy is what gets maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_Init_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exApp
        Finally
            ' Only local references are cleared here; the workbook itself stays open in Excel for
            ' the learner.
            oOriginalWb = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Ajout du commentaire et initialisation des cellules actives
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWb As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Relies on Init having opened and activated the working copy, so the active workbook
            ' is that copy.
            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Envoi du commentaire au classeur
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.FirstSheet, "E12"))
            ' The first sheet gets comments in E12 and L11, and sheets two to four in D11. PreTest
            ' passes this same list to IsCommentOK to check that the comments are still there.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.FirstSheet, "L11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.SecondSheet, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.ThridSheet, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.FourthSheet, "D11"))
            My.Component.InitComplete.CreateComment(Resources, oWb, workbookManager.CommentCells)

            ' Envoi des cellules actives
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.FourthSheet, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.ThridSheet, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.SecondSheet, "A1"))
            ' The first sheet is listed last, and PreTest later requires the first sheet to be the
            ' active one. Its active cell is A11, while the other sheets use A1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(enuSheetNumber.FirstSheet, "A11"))
            My.Component.InitComplete.ActiveCell(Resources, oWb, workbookManager.ActiveCells)

            '-- Recuperation du nombre de feuilles du classeur
            workbookManager.SheetsCount = oWb.Sheets.Count

            '-- Recuperation de chaque nom de feuilles
            For i As Integer = 1 To oWb.Sheets.Count
                ' Each sheet is cast to Worksheet. A sheet of another kind makes the cast throw,
                ' and the error is reported as InitComplete_Error. The names are stored in index
                ' order for IsSheetsNameOK.
                workbookManager.SheetsNames.Add(CType(oWb.Sheets(i), Worksheet).Name)
            Next

            '-- Sauvegarde du classeur afin d'appliquer la commande a l'ouverture de l'exercice
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_InitComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exApp
        Finally
            oWb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Mise en place des pré-tests
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Every check below returns the first non-Ok state it meets. MyBase.PreTest runs only when
        ' all of them pass, so their order decides which problem the learner is told about first.
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oWb As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Excel is brought to the front before the edit-mode check and the workbook lookup.
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Recuperation du classeur
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' A ce moment le classeur est bien ouvert
            ' Verification que le classeur est masquer correctement
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification que le classeur est actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWb)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification du nombre de feuilles par rapport au classeur source
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWb, workbookManager.SheetsCount)
            ' Compares against the count InitComplete recorded, so a learner who added or deleted
            ' a sheet is stopped before grading.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification des noms de feuilles par rapport à la source
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWb, workbookManager.SheetsNames)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification que la feuille 1 est bien actif
            oReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(oWb.Sheets(enuSheetNumber.FirstSheet), Worksheet))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification que le commentaire est bien present dans les cellules prédéfinies
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWb, workbookManager.CommentCells)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification que la plage pour le formatage est bien vide par rapport à la source
            oReadyState = My.Component.PreTest.IsEmptyCell(Resources, CType(oWb.Sheets(enuSheetNumber.FirstSheet), Worksheet), "H12:I12")
            ' H12:I12 is the range the learner must format. It has to be empty and, as checked
            ' next, must contain no merged cells.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Verification que la plage pour le formatage ne contient pas de cellules fusionnées
            oReadyState = My.Component.PreTest.HasMergedCell(Resources, CType(oWb.Sheets(enuSheetNumber.FirstSheet), Worksheet), "H12:I12")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_PreTest_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exApp
        Finally
            oWb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Mise en place du test pour controler la validité de l'exercice
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oWb As Workbook = Nothing
        Dim oSheet As Worksheet = Nothing
        Dim oRange As Range = Nothing
        Dim oStyle As Style = Nothing
        ' The result is created before any work, so the caller gets a Result object even when
        ' grading leaves early.
        result = New Interfaces.AssignedUnit.Result()

        '-- Recuperation des objets
        oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            '-- Recuperation de la feuille 1 pointée par l'exercice
            oSheet = CType(oWb.Sheets(enuSheetNumber.FirstSheet), Worksheet)
            oRange = oSheet.Range("H12")

            oRange = oSheet.Range("H12:I12")
            ' Style is read for the whole two-cell range H12:I12, so the check covers both target
            ' cells together.
            oStyle = CType(oRange.Style, Style)

            '-- Si style appliqué à la cellule H12
            If oStyle Is Nothing Then
                result.Score = enuPoint.Zero
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns an Ok ReadyState. The grade is carried only in
                ' result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-- Si la style appliqué à la cellule H12 est le bon
            If Not (oStyle.Name.ToLower = Resources.GetStringValue("Var_StyleName").ToLower) Then
                result.Score = enuPoint.Zero
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-- Verification qu'aucune autre cellule ne possede le style
            oRange = oSheet.Range("G11:J13")
            If Not oRangeStyleCorrect(oRange) Then
                result.Score = enuPoint.Zero
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '-- Score maximum
            result.Score = enuPoint.Hundred
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_Test_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exApp
        Finally
            oWb = Nothing
            oSheet = Nothing
            oRange = Nothing
            oStyle = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Fonction utilisé dans le test , permettant de vérifier que le style est appliqué uniquement sur la plage de cellule voulu
    ''' </summary>
    Private Function oRangeStyleCorrect(ByVal range As Range) As Boolean

        Dim oRng As Range = Nothing
        Dim oStyle As Style = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "oRangeStyleCorrect")

        Try

            ' Walks every cell of the given range. The first cell outside H12 and I12 that carries
            ' the expected style ends the loop with False.
            For Each oRng In range

                oStyle = CType(oRng.Style, Style)
                ' The addresses are absolute A1 strings, so the two target cells are matched as
                ' "$H$12" and "$I$12". For example, J13 reads "$J$13" and is checked.
                If Not oRng.Address = "$H$12" And Not oRng.Address = "$I$12" Then
                    If Not oStyle Is Nothing Then
                        ' This comparison is case-sensitive, unlike the lowercase comparison in
                        ' Test. A neighbouring cell styled only with different letter case is
                        ' therefore not counted here.
                        If oStyle.Name = Resources.GetStringValue("Var_StyleName") Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oRangeStyleCorrect", "False")
                            Return False
                        End If
                    End If
                End If

            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oRangeStyleCorrect")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction oRangeStyleCorrect de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_oRangeStyleCorrect_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oRangeStyleCorrect")
            Throw exApp
        Finally
            oRng = Nothing
            oStyle = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "oRangeStyleCorrect", "True")

        ' Reached only when none of the inspected cells outside the target carries the style.
        Return True

    End Function

    ''' <summary>
    ''' Mise en place de la fin de test
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim oReadyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder cleanup. If the cleanup
                ' fails its state is returned; otherwise the original None state is returned.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The same edit-mode check PreTest uses. While Excel is in edit mode, the steps below
            ' that close files are not reached.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' On ferme le fichier de travail en sauvegardant les éventuelles modifs.
            My.Component.TestComplete.CloseWorkingFile(Resources, enuSheetNumber.FirstSheet, True)

            ' On ferme l'application les autres fichiers ouverts.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres utilisateur d'Excel
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Suppression du contenu de .\Template et .\jalralor puis copie du fichier de résultat.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exApp.ErrorNumber = enuExceptionNumber.AU4x6211_TestComplete_Error
            Trace.TraceError("Error : " & exApp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exApp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is called only after every cleanup step has returned Ok.
        Return MyBase.TestComplete()

    End Function

End Class
