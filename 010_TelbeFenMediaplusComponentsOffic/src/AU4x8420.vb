Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

''' <summary>
''' Chapitre: Créer et mettre en forme une zone de texte dans Excel
''' Unité: 8420
''' Objectif :  Créer un Effet WordArt à partir d'une forme incurvée prédéfinie
''' </summary>
Friend Class AU4x8420
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Guid qui identifie de façon unique l'unité (Enregistré en base de données)
    ''' </summary>
    ''' <value>Guid d'identification de l'unité</value>
    ''' <returns>Guid d'identification de l'unité</returns>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' The base field is stored untyped. The getter casts it to the Excel Paths type,
            ' so it throws InvalidCastException if the field holds any other type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' This is set in PreInit and read in TestComplete, so it carries state across phases of
    ''' the same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Classe qui contient les diverses informations sur le classeur.
    ''' Ex: Nom des feuilles, commentaires, cellules sélectionnées...
    ''' </summary>
    Dim workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

    ''' <summary>
    ''' Permet de nettoyer et remettre dans l'état initial le logiciel pour la prochaine unité
    ''' Lors de ce test, c'est le document Excel qui sera enregistré sur le poste de l'élève.
    ''' Il faut donc fermer ce document.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Every exit path below ends the trace with FinTrace before returning or throwing, so
        ' the start and end entries stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' CommonTasks decides first. Any non-Ok state returns early and skips the
            ' edit-mode check, the closing of files and the restoring of parameters.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for Ko are the files in the working folders closed before returning. If
                ' that close fails, its own state is returned instead of the Ko state.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyState As AssignedUnit.ReadyState
                    ' Other non-Ok states from CommonTasks return without closing any files.
                    readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            'Fonction qui vérifie les conditions pour faire
            'apparaître le message pour passer à l'UA suivante
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            'Fermeture du fichier sauf si le fichier n'est pas en mode modifié
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture de tous les fichiers d'Excel
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Ferme tous les fichiers d'Jalralor
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            ' Exceptions already of this type keep their own error number and are rethrown
            ' unchanged. Any other exception is wrapped with this phase's code.
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_TestComplete_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wiuException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' The base implementation is reached only when every close above returned Ok.
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Gestion de l'UA : Création d'un Wordart à partir d'une Forme incurvée prédéfinie
    ''' Déclaration des cellules avec les lignes et colonnes de commentaires
    ''' Déclaration des cellules avec les cellules à sélectionner en fin de test
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        ' Début de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")


        Try
            ' Déclare les cellules actives et les commentaires attendus
            WorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Excel sheet collections are 1-based. Each key below pairs this sheet index with
            ' a cell address on that sheet.
            Const intSheetIndex As Integer = 1

            ' Ajoute les cellules qui contiennent un commentaire dans le classeur de l'élève
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(intSheetIndex, "K9"))

            ' The comment is created in the student's workbook here, and PreTest later checks
            ' it with IsCommentOK against the same list.
            My.Component.InitComplete.CreateComment(Resources, WorkBook, workbookManager.CommentCells)

            ' Ajoute les cellules actives dans le classeur de l'élève
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(intSheetIndex, "G2"))

            My.Component.InitComplete.ActiveCell(Resources, WorkBook, workbookManager.ActiveCells)
            ' The sheet count and names recorded here are the reference values. PreTest
            ' compares against them, so any sheet the student adds, removes or renames stops
            ' the test.
            workbookManager.SheetsCount = WorkBook.Sheets.Count

            'Remplissage des infos d'Excell dans la classe WorkBookManager
            For i As Integer = 1 To WorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(WorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Remplit le tableau de Shape contenant les zones de textes avec contenu
            Sheet = CType(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            For i As Integer = 1 To Sheet.Shapes.Count
                objShape = Sheet.Shapes.Item(i)
                ' Only shapes of type msoTextBox are kept; every other shape on the sheet is
                ' ignored.
                If objShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(objShape.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                    ' Only the first text box is recorded, so the list holds zero or one
                    ' entry. Later phases read Item(0).
                    Exit For
                End If
            Next

            ' Sauvegarde le WorkBook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_InitComplete_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wiuException
        Finally
            ' The COM references are dropped on every path, including after an exception.
            WorkBook = Nothing
            Sheet = Nothing
            objShape = Nothing
        End Try

        ' Fin de la méthode
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Contrôle si la page est prête à l'emploi.
    ''' </summary>
    ''' <returns>Retourne un enumération(EnuReadyState) et un dictionnaire objMessageBoxContent qui contient le message qui s'affiche si problème</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objReadyState As AssignedUnit.ReadyState

        ' Début de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            ' Fonction qui vérifie les conditions pour faire
            ' apparaître le message pour passer à l'UA suivante
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            ' Excel is activated before the edit-mode and workbook checks that follow.
            My.Component.ApplicationManager.Activate()

            ' Fonction qui vérifie les conditions pour faire
            ' apparaître le message pour passer à l'UA suivante
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            ' GetWorkBook supplies objWorkbook. The later checks use it only after this call
            ' has returned Ok.
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources,
                                                                Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources,
                                                                  objWorkbook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            ' The checks from here on compare the current workbook against the reference
            ' values captured in InitComplete. The first failing check decides the message.
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources,
                                               objWorkbook,
                                               workbookManager.SheetsCount)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            ' The 1 is the sheet index used in InitComplete when the text box was recorded.
            objReadyState = My.Component.PreTest.IsShapeOK(Resources,
                                                           objWorkbook,
                                                           1,
                                                           workbookManager.Shape)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

            ' Item(0) relies on InitComplete having found a text box. With an empty list, the
            ' exception is wrapped with the PreTest error code.
            objReadyState = IsTextBoxEmpty(resources:=Resources,
                                           sheet:=CType(objWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet),
                                           nameTextBox:=workbookManager.Shape.Item(0).Key)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return objReadyState
            End If

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_PreTest_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wiuException
        Finally
            objWorkbook = Nothing
        End Try

        ' Fin de la méthode
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Teste la fonction réalisée par l'élève.
    ''' </summary>
    ''' <param name="result">Retourne une notation et un commentaire (Bonne réponse, Rate, Mauvaise réponse, Oubli....) en fonction du test</param>
    ''' <returns>Retourne un enumération(EnuReadyState) et un dictionnaire objMessageBoxContent qui contient le message qui s'affiche si problème</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        ' Result is assigned before the Try, so the ByRef argument is never left as Nothing,
        ' even when an exception escapes.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        'Début de la méthode
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            'Compare si le Shape est un WordArt
            objShape = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Shapes.Item(workbookManager.Shape.Item(0).Key)

            Dim objLayoutType As Integer
            ' This inner Try turns any failure to read the preset into a zero score with the
            ' SRF message. The failure never reaches the outer handler as an error.
            Try
                objLayoutType = CType(objShape.TextEffect.PresetShape, Integer)
            Catch ex As Exception
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                ' The state is Ok even for a wrong answer, because the grade travels in result
                ' and not in the state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' Only the CascadeDown preset scores. Any other readable preset gets 0 with the B
            ' message.
            If objLayoutType <> Microsoft.Office.Core.MsoPresetTextEffectShape.msoTextEffectShapeCascadeDown Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Bonne réponse
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_Test_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wiuException
        Finally
            objShape = Nothing
        End Try

        'Fin de la méthode
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' When no exception escapes, Test always returns Ok. For example, a non-WordArt shape
        ' gives Score 0 and SRF, CascadeDown gives 100, and both return Ok.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Prépare le pretest
    ''' Le Preinit prepare le logiciel avant le Pretest
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' If the application is not valid, nothing else in PreInit runs, and
            ' userParameters stays as it was.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return objReadyState
            End If

            Dim processNameEffectiveresult As String = Resources.ApplicationProcessName
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processNameEffectiveresult, objAU101)

            ' These saved parameters are what TestComplete restores.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_PreInit_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wiuException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copie le fichier inital dans le dossier de travail de l'élève
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim pctlFileInfos As FileInfos
        Try
            'Copie du fichier dans le répertoire de travail
            Dim pctlFolderInfos As FolderInfos = New FolderInfos() With {
                                           .SourceFolder = Paths.SourceFilePath,
                                           .DestinationFolder = Paths(Resources)
                                                       }
            pctlFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                          Resources.GetStringValue("File_DestinationName_1"))

            pctlFolderInfos.FileInfosList.Add(pctlFileInfos)

            ' The source file is copied into the working folder before Open, so the student
            ' edits the copy and not the source.
            FileSystem.FileCopy(pctlFolderInfos)


            'Ouvre le classeur  du dossier travail de l'élève
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook =
                My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()
            If workbook IsNot Nothing Then
                ' The window is maximised only after the workbook has been opened and
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'FinalTasks copier le fichier dans le dossier template
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_Init_Error
            Trace.TraceError("Error : " & wiuException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wiuException
        Finally
            pctlFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    Friend Function IsTextBoxEmpty(resources As V1.ResourceManager, sheet As Microsoft.Office.Interop.Excel.Worksheet, nameTextBox As String) As AssignedUnit.ReadyState
        Dim objMessageBoxContent As New MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType().ToString, "IsTextBoxEmpty")
        Try

            ' Text made only of whitespace counts as empty. This state shows the warning and
            ' lets the student try again instead of scoring.
            If sheet.Shapes.Item(nameTextBox).TextFrame2.TextRange.Text.Trim() = String.Empty Then
                objMessageBoxContent.Message = resources.GetStringValue("General_Message_D")
                objMessageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                objMessageBoxContent.Buttons = MessageBoxButtons.OK
                objMessageBoxContent.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType().ToString, "IsTextBoxEmpty", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, objMessageBoxContent)
            End If

            TraceHelp.FinTrace(Me.GetType().ToString, "IsTextBoxEmpty", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "IsTextBoxEmpty")
            Throw
        Catch ex As Exception
            Dim wiuException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille", ex)
            wiuException.ErrorNumber = enuExceptionNumber.AU4x8420_IsTextBoxEmpty_Error
            Trace.TraceError("Error : " & wiuException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "IsTextBoxEmpty")
            Throw wiuException
        Finally
        End Try
    End Function

#Region "Private Enum"
    ''' <summary>
    ''' Liste des codes erreur de l'unité. Ils doivent être unique sur le projet.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase wraps unexpected errors with its own code, so a logged number identifies
        ''' the phase. New codes must stay unique across the project.
        ''' </summary>
        AU4x8420_PreInit_Error = 64510285
        AU4x8420_Init_Error = 64510286
        AU4x8420_InitComplete_Error = 64510287
        AU4x8420_PreTest_Error = 64510288
        AU4x8420_Test_Error = 64510289
        AU4x8420_TestComplete_Error = 64510290
        AU4x8420_IsTextBoxEmpty_Error = 64510291
    End Enum
#End Region

End Class
