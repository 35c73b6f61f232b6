Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' Grades one exercise through the PreInit, Init, InitComplete, PreTest, Test and TestComplete
''' phases. The sheet baselines and comment cells that InitComplete records in workbookManager
''' are read back by PreTest and Test.
''' </summary>
Friend Class AU4x6807
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Variable au niveau de la classe afin de refléter les paramètres utilisateurs
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Property permettant de qualifier la propriété générique du Panel de propriétés de la composante. Fait la conversion (cast) de l'objet Paths en une sous-classe dite spécialisée et par conséquent typée
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds any other Paths type,
            ' so every caller of Paths needs the Excel component's own Paths object.
            Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Created once with the instance and set to Nothing at the end of TestComplete, so
    ''' InitComplete, PreTest and Test cannot run again on this instance after that.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager


#Region "Types"
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The members that follow count up by one from this value, so Init is 12360899,
        ''' InitComplete 12360900 and IsCorrectRefName 12360906.
        ''' </summary>
        AU4x6807_PreInit_Error = 12360898
        AU4x6807_Init_Error
        AU4x6807_InitComplete_Error
        AU4x6807_PreTest_Error
        AU4x6807_Test_Error
        AU4x6807_TestComplete_Error
        AU4x6807_IsCorrectImport_Error
        AU4x6807_GetQueryCount_Error
        AU4x6807_IsCorrectRefName_Error
    End Enum
#End Region

    ''' <summary>
    ''' Phase de Pré-Initialisation de l'Unité Assignée
    ''' </summary>
    ''' <remarks>Copie les fichiers</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Every phase follows the same rule: a WindowsApplicationException is rethrown as it
        ' is, so its own ErrorNumber is kept, and any other exception is wrapped with this
        ' class's number for the phase.
        Try
            Dim iReadyState As AssignedUnit.ReadyState

            ' When the application check is not Ready, the method returns before
            ' SaveUserParameters, so userParameters stays Nothing for RestoreUserParameters in
            ' TestComplete.
            iReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return iReadyState
            End If
            Dim appliProcessName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appliProcessName, au101)
            'Enregistrement des paramètres de l'application
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only when every step above succeeded.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Phase d'Initialisation de l'Unité Assignée
    ''' </summary>
    ''' <remarks>Ouverture des fichiers nécessaires à l'Unité Assignée</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim sourceDestinationFolder As Client.Plugin.Base.Component.FolderInfos
        Dim sourceDestinationFileList As Client.Plugin.Base.Component.FileInfos
        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Both files are copied into the temp folder, and the workbook is then opened from
        ' that copy.
        Try
            'Déclaration et initialisation de la structure des répertoires utilisée par la fonction File.Copy
            sourceDestinationFolder = New Client.Plugin.Base.Component.FolderInfos
            sourceDestinationFolder.SourceFolder = Me.Paths.SourceFilePath
            sourceDestinationFolder.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            'Ajout d'un premier fichier à la liste
            sourceDestinationFileList = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The first file is the workbook that is opened and graded.
            sourceDestinationFolder.FileInfosList.Add(sourceDestinationFileList)

            'Ajout d'un second fichier à la liste
            sourceDestinationFileList = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            ' The second file is the text file that the learner must import. Test and
            ' GetQueryCount look for its name in query connections.
            sourceDestinationFolder.FileInfosList.Add(sourceDestinationFileList)

            'Copie des Fichiers avec overwrite activé
            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceDestinationFolder)

            'Evénement windows => pas bloquant
            'Open the first workbook
            classeur = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Evénement windows => pas bloquant
            'Does the first workbook is Actif
            classeur.Activate()

            'Does the first workbook is Maximize
            If Not classeur Is Nothing Then
                ' Maximizing goes through ActiveWindow, so it relies on the Activate call
                ' above having made this workbook the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            ' These lines only drop the local references. The workbook stays open in Excel for
            ' the next phases.
            classeur = Nothing
            sourceDestinationFileList = Nothing
            sourceDestinationFolder = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Phase de Finalisation de l'Initialisation de l'Unité Assignée
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' ActiveWorkbook is the working file here because Init opened and activated it.
        Try
            'Activation du Classeur
            classeur = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Commentaires pour chaque cellules, Feuille de Calcul
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "E4"))
            ' Each pair is (sheet index, cell address): comments go on L13 of sheet 1 and E4
            ' of sheet 2. PreTest checks these same pairs with IsCommentOK.
            My.Component.InitComplete.CreateComment(Me.Resources, classeur, Me.workbookManager.CommentCells)

            'Activation des Cellules
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' Both sheets start with A1 selected.
            My.Component.InitComplete.ActiveCell(Me.Resources, classeur, Me.workbookManager.ActiveCells)

            'Nombre de Feuilles de Calcul
            Me.workbookManager.SheetsCount = classeur.Sheets.Count

            'Noms des Feuilles de Calcul
            For z As Integer = 1 To classeur.Sheets.Count
                ' Names are added in sheet order starting at sheet 1, and the sheet count
                ' above is stored alongside them. PreTest compares the workbook against both
                ' of these baselines. The Save that follows writes the added comments into the
                ' working file.
                Me.workbookManager.SheetsNames.Add(DirectCast(classeur.Sheets.Item(z), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next z

            'Sauvegarde
            classeur.Save()

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        Finally
            classeur = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Phase de Pré-Test de l'Unité Assignée
    ''' </summary>
    ''' <remarks>Vérifie si l'application est opérationnelle</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim iReadyState As AssignedUnit.ReadyState
        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order and stop at the first one that is not Ready, and the
        ' caller gets that state. The workbook reference from GetWorkBook is needed by every
        ' check after it.
        Try
            'Vérification des paramètres communs
            iReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 1
            My.Component.ApplicationManager.Activate()

            '#Brève 2
            'Is the App In Edit Mode
            iReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 3
            'Get the Workbook Reference
            iReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, classeur, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 4
            'Is the Working File Hide
            iReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 5
            'Is the working File is active
            iReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, classeur)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 6
            'Is the numbers of the sheets is OK
            iReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, classeur, Me.workbookManager.SheetsCount)
            ' The baseline is the sheet count recorded in InitComplete, so adding or deleting
            ' a sheet stops the grading here.
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Brève 7
            'Is the names of the sheets is OK
            iReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, classeur, Me.workbookManager.SheetsNames)
            ' The baseline is the list of names recorded in InitComplete, so renaming a sheet
            ' stops the grading here.
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            '#Breve 8
            'Is the sheet active ?
            iReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, classeur.Sheets.Item(2))
            ' Sheet 2 has to be the active sheet. GetQueryCount reads the query tables of the
            ' active sheet, not of a sheet chosen by index.
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If
            '#Breve 9 
            iReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, classeur, Me.workbookManager.CommentCells)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        Finally
            classeur = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Phase de Test de l'Unité Assignée
    ''' </summary>
    ''' <remarks>Envois le résultat du test à la MediaPlusBar</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Result is replaced at entry, so the caller never sees a score left over from an
        ' earlier call.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim feuille As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim plage As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim sRequeteSE As Microsoft.Office.Interop.Excel.QueryTable = Nothing
        Dim nomDeCellule As Microsoft.Office.Interop.Excel.Name = Nothing
        'Déclaration de la Réponse Html en chaine vide
        Dim sResponse As String = String.Empty

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Checks run in this order and the first failure decides the message: empty A3 gives
        ' A, then the import check gives G, F or H, a query count of 0 gives D and more than 1
        ' gives B, the reference name gives C, and the named range gives E. Every graded
        ' outcome returns Ready, and the score is only ever 0 or 100.
        Try
            'Classeur Actif
            classeur = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Feuille Calcul active (N°2)
            feuille = classeur.Sheets.Item(2)
            'Range Cellule A3 de la Feuille Calcul active (N°2)
            plage = feuille.Range("A3")

            '#Test Range A3
            'A3 Vide => Erreur 1 "Html_Response_A"
            'Chercher la Cellule à partir de laquelle doit "débuter" le Tableau d'Import
            If plage.Text.ToString = String.Empty Then
                ' Text is the value as displayed in A3, so the import is treated as missing
                ' when nothing shows in A3.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#Test Range A3
            'Correct Import ?
            If Not Me.IsCorrectImport(feuille, sResponse) Then
                ' The response text is set by IsCorrectImport to whichever of its own checks
                ' failed.
                result.Score = 0
                result.Message = sResponse
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", sResponse)
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#Test Data
            'Mise à jour et Requete SE ?
            Dim iCountQuery As Integer = Me.GetQueryCount(classeur)
            'Combien de Link avec Requete sur le fichier dest02.txt ?
            'Reception de la valeur 0
            If iCountQuery = 0 Then
                ' A count of 0 also covers the case where GetQueryCount found a query table
                ' with no workbook connection that is named after the text file.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iCountQuery > 1 Then
                ' Only one query table that refers to the text file is accepted.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Récupérer la ContinuitySO du dest02.txt
            For i As Integer = 1 To feuille.QueryTables.Count
                ' The match is case-insensitive, and the last matching query table on sheet 2
                ' is the one kept.
                If feuille.QueryTables.Item(i).Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                    sRequeteSE = feuille.QueryTables.Item(i)
                End If
            Next


            'Renvoi une variable d'état
            'Verif du Nom de la référence
            If Not Me.IsCorrectRefName(classeur, sRequeteSE) Then
                ' A workbook name has to match the query table's name once the sheet prefix is
                ' removed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '#Test nom de cellule
            'Verif du nom de cellule = Sheet 2 Range A3:G14
            'Si pas de nom de cellule ou Error 400
            For i As Integer = 1 To classeur.Names.Count
                ' The sheet prefix is removed before comparing. For a sheet named Data,
                ' "Data!Result" becomes "result", and a workbook-level "Result" gives the same
                ' text. The last name that matches is the one kept.
                If classeur.Names.Item(i).Name.ToLower.Replace(Me.workbookManager.SheetsNames(1).ToLower & "!", "") = sRequeteSE.Name.ToLower Then
                    nomDeCellule = classeur.Names.Item(i)
                End If
            Next
            ' The name has to point at exactly A3:G14 of that sheet, which is 12 rows by 7
            ' columns. For a sheet named Data the expected text is "=data!$a$3:$g$14",
            ' compared in lower case.
            If nomDeCellule.RefersTo.ToString.ToLower <> "=" & Me.workbookManager.SheetsNames(1).ToLower & "!$a$3:$g$14" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when every check above passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        Finally
            classeur = Nothing
            feuille = Nothing
            plage = Nothing
            sRequeteSE = Nothing
            nomDeCellule = Nothing
        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase de Terminaison du Test de l'Unité Assignée
    ''' </summary>
    ''' <remarks>Fermeture des fichiers et des applications créés par l'Unité Assignée</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Cleanup order: first the common checks, then leaving edit mode, closing the working
        ' file, closing other files, restoring the user parameters saved in PreInit, and
        ' finally closing what remains in the temp and template folders.
        Try
            '#Brève 1
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When the common tasks report Busy, the files in the temp and template
                ' folders are closed anyway. A failure there is returned, and otherwise the
                ' original Busy state is returned.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeAllResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeAllResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeAllResult
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '#Brève 2
            'Is the File in edit mode
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Files cannot be closed while Excel is in edit mode, so the method stops here
            ' before anything is closed.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '#Brève 3
            'CloseAll workbook => Close the working file without Saving modification
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2, True)

            '#Brève 4
            'Close All others files
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '#Brève 5
            'Get the user parameter
            'Reload the user parameter
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            '#Brève 6
            'CloseAll all preview window fils by another treatment
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The user parameters were restored just above from the copy saved in PreInit.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

    '********************************************************************************************************************************************************************************************
    '************************************************************************ PRIVATE SUBS **********************************************************************************************

    Private Function IsCorrectImport(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef response As String) As Boolean
        Dim formCommon As New Tools.Common
        Dim state As Boolean = True
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectImport")

        Try
            'A3 commence par "NSO;Nirsso Group;285"
            'A12 commence par "CKE;Carkea Group;26"
            'B3 et B12 Vides
            If sheet.Range("A3").Text.ToString.StartsWith("NSO;Nirsso Group;285") And sheet.Range("A12").Text.ToString.StartsWith("CKE;Carkea Group;26") And sheet.Range("B3").Value Is Nothing And sheet.Range("B12").Value Is Nothing Then
                ' The expected first-line text sits whole in A3 and A12 while B3 and B12 are
                ' empty. This means the lines were imported without being split on ";" into
                ' columns.
                response = Me.Resources.GetStringValue("Html_Response_G")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_G")
                Return False
            End If

            'A3 = "NSO" ou A12 = "CKE"
            If sheet.Range("A3").Text.ToString.Trim <> "NSO" And sheet.Range("A12").Text.ToString.Trim <> "CKE" Then
                ' This is reached only when A3 and A12 both differ from their codes, because
                ' the And means one match is enough to go on. Trim allows for padding around
                ' the code.
                response = Me.Resources.GetStringValue("Html_Response_F")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_F")
                Return False
            End If

            'Tableau de valeurs à comparer
            Dim arrFirstColumn() As Double = {314.75, 145, 443.25, 260.25, 182.75, 447.75, 20.25, 82.5, 226.25, 39.5}
            Dim arrFirstColumnA2 As Double() = {7.25, 0.75, -9.5, 18.25, -5, -7.25, 0.25, 1.5, -7.5, 2.5}
            Dim arrSecondColumn() As Double = {2.3, 0.5, -2, 7.5, -2.3, -1.5, 1.2, 1.8, -3.1, 6.7}

            ' Equals on the boxed cell value is true only for a Double with exactly the same
            ' value, so a number stored as text does not match. An empty cell among the 30
            ' sets state to False, and the value checks below are then skipped.
            For Each col As Integer In New Integer() {4, 6, 7}
                For row As Integer = 3 To 12
                    If DirectCast(sheet.Cells(row, col), Microsoft.Office.Interop.Excel.Range).Value Is Nothing Then state = False
                Next row
            Next col
            If state Then
            If Not DirectCast(sheet.Cells(3, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(0)) Then state = False
            If Not DirectCast(sheet.Cells(4, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(1)) Then state = False
            If Not DirectCast(sheet.Cells(5, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(2)) Then state = False
            If Not DirectCast(sheet.Cells(6, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(3)) Then state = False
            If Not DirectCast(sheet.Cells(7, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(4)) Then state = False
            If Not DirectCast(sheet.Cells(8, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(5)) Then state = False
            If Not DirectCast(sheet.Cells(9, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(6)) Then state = False
            If Not DirectCast(sheet.Cells(10, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(7)) Then state = False
            If Not DirectCast(sheet.Cells(11, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(8)) Then state = False
            If Not DirectCast(sheet.Cells(12, 4), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumn(9)) Then state = False

            If Not DirectCast(sheet.Cells(3, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(0)) Then state = False
            If Not DirectCast(sheet.Cells(4, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(1)) Then state = False
            If Not DirectCast(sheet.Cells(5, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(2)) Then state = False
            If Not DirectCast(sheet.Cells(6, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(3)) Then state = False
            If Not DirectCast(sheet.Cells(7, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(4)) Then state = False
            If Not DirectCast(sheet.Cells(8, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(5)) Then state = False
            If Not DirectCast(sheet.Cells(9, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(6)) Then state = False
            If Not DirectCast(sheet.Cells(10, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(7)) Then state = False
            If Not DirectCast(sheet.Cells(11, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(8)) Then state = False
            If Not DirectCast(sheet.Cells(12, 6), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrFirstColumnA2(9)) Then state = False

            If Not DirectCast(sheet.Cells(3, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(0)) Then state = False
            If Not DirectCast(sheet.Cells(4, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(1)) Then state = False
            If Not DirectCast(sheet.Cells(5, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(2)) Then state = False
            If Not DirectCast(sheet.Cells(6, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(3)) Then state = False
            If Not DirectCast(sheet.Cells(7, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(4)) Then state = False
            If Not DirectCast(sheet.Cells(8, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(5)) Then state = False
            If Not DirectCast(sheet.Cells(9, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(6)) Then state = False
            If Not DirectCast(sheet.Cells(10, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(7)) Then state = False
            If Not DirectCast(sheet.Cells(11, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(8)) Then state = False
            If Not DirectCast(sheet.Cells(12, 7), Microsoft.Office.Interop.Excel.Range).Value.Equals(arrSecondColumn(9)) Then state = False
            End If

            If state = False Then
                response = Me.Resources.GetStringValue("Html_Response_H")
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_H")
                Return False
            End If

            ' This is reached only when the delimiter check, the code check and all 30 values
            ' passed.
            Return True

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport")
            Throw
        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectImport du point : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_IsCorrectImport_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport")
            Throw newEx
        End Try

    End Function

    ''' <summary>
    ''' Procédure permettant de vérifier le nombre de lien créer 
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <remarks>Si le lien, il doit être unique, si pas de lien , la variable retourne 0</remarks>
    Private Function GetQueryCount(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Integer
        Dim requete As Microsoft.Office.Interop.Excel.QueryTable = Nothing
        Dim iCountQuery As Integer = 0
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "GetQueryCount")

        ' The active sheet is read rather than a sheet by index, so PreTest's check that sheet
        ' 2 is active decides which sheet is counted. If the active sheet is not a worksheet,
        ' DirectCast fails and the error comes out as the GetQueryCount error.
        Try
            'RechercheLien sur la Feuille Active
            If DirectCast(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count = 0 Then
                'Trace
                TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", "0")
                Return 0
            End If
            'RechercheLien sur la Feuille Active
            For i As Integer = 1 To DirectCast(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count
                requete = DirectCast(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Item(i)
                'RechercherLiens si pas de Connexion et Nom de fichier Requete != "dest02"
                If requete.WorkbookConnection Is Nothing And requete.Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_2").ToLower.Substring(0, Me.Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", "0")
                    ' This is reached when a query table has no workbook connection and is
                    ' named like the text file without its last four characters. For example,
                    ' "data.txt" gives "data". The result is then 0 whatever other tables
                    ' exist. If the file name is shorter than four characters, Substring
                    ' throws.
                    Return 0
                Else
                    'incrémenter la varibale de la connection du fichier .txt
                    If requete.Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                        ' The file name is looked for anywhere in the connection text,
                        ' ignoring case. A text import's connection has the form "TEXT;"
                        ' followed by the path.
                        iCountQuery += 1
                    End If
                End If
            Next

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount")
            Throw


        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CountLink du point : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_GetQueryCount_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount")
            Throw newEx

        Finally
            requete = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", "iCountQuery")

        ' 0 means no import was found, 1 is the only count that Test accepts, and more than 1
        ' means the file was imported several times.
        Return iCountQuery
    End Function

    ''' <summary>
    ''' Fonction permettant de vérifier le nom de référence
    ''' de la cellule de la requete créer à l'import du fichier .txt
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <param name="query"></param>
    ''' <remarks>nom de la requete doit EXACTEMENT être le même que celui de la cellule sélectionner, si ce n'est pas le cas c'est faux</remarks>
    Private Function IsCorrectRefName(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal query As Microsoft.Office.Interop.Excel.QueryTable) As Boolean
        'déclaration des variables objets
        Dim refName As Microsoft.Office.Interop.Excel.Name = Nothing
        Dim txt As String
        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRefName")

        Try
            ' Each name is compared with the sheet prefix taken out, ignoring case. The first
            ' match returns True, and a workbook with no names returns False.
            For i As Integer = 1 To workbook.Names.Count
                'Récupérer le Nom de la Cellule
                refName = workbook.Names.Item(i)
                'Nom de la Cellule
                txt = refName.Name.ToLower.Replace(Me.workbookManager.SheetsNames(1).ToLower & "!", "")
                'Comparer le Nom de la Cellule avec le nom de la Requete SE
                If txt = query.Name.ToLower Then
                    'Trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", "True")
                    Return True
                End If
            Next

        Catch wae As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw

        Catch ex As System.Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectRefName du point : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6807_IsCorrectRefName_Error
            Trace.TraceError("Error : " & newEx.ToString)
            'Trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw newEx

        Finally
            refName = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", "False")

        ' This is reached when no workbook name, with its prefix removed, equals the query
        ' table's name.
        Return False
    End Function

End Class
