' Grades one Excel exercise through the PreInit, Init, InitComplete, PreTest, Test and
' TestComplete steps of its base model. It copies a source workbook into the working folder and
' opens it, then records comment cells, active cells and the sheet names in a shared
' WorkbookManager. PreTest checks the learner's workbook against that snapshot, and Test scores
' whether A1 on the first sheet is bold, italic and in one exact font color while B1 and A2 carry
' no bold, italic or non-zero color. Settings saved in PreInit are restored in TestComplete, and
' values captured in InitComplete are read by PreTest, so that call order matters. Each step wraps
' unexpected errors in a WindowsApplicationException tagged with a step-specific number and
' rethrows exceptions already of that type unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Security
Imports frm = TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports app = TelbeFen.Mediaplus.Client.Plugin.Base.Component.Applications
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Xl = Microsoft.Office.Interop.Excel

''' <summary>
''' Steps are overrides of AssignedUnitModel. Each step that passes its own checks returns the base
''' implementation's state, except Test, which builds its own Ok state and reports the grade only
''' through its ByRef result.
''' </summary>
Class AU4x8116
    Inherits AssignedUnitModel

    'AU4x8116
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and shared across steps. InitComplete fills CommentCells,
    ''' ActiveCells, SheetsCount and SheetsNames, and PreTest reads CommentCells, SheetsCount and
    ''' SheetsNames back to compare the open workbook against them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#Region " Properties"

    '*******************************************************************************
    ' Name: Guid	
    ' 
    ' Description: Get Identifiant unique de l'unité affectée.
    '				Propriété surchargée.
    '*******************************************************************************
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim guidResult As New System.Guid()

            Return guidResult
        End Get
    End Property

    '*******************************************************************************
    ' Name: Paths
    ' 							
    ' Description: Objet permettant d'accéder aux différents répertoires de travail.
    '*******************************************************************************
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base field pioPaths to Component.Paths, so an object of another type
            ' stored there makes this getter throw. Because the property is declared Shadows, a
            ' call through a base-typed reference reaches the base member instead of this one.
            Return CType(Me.pioPaths, Component.Paths)
        End Get

        Set(ByVal aioPathsValue As Component.Paths)
            Me.pioPaths = aioPathsValue
        End Set
    End Property

#End Region

#Region " Overridable step"

    '******************************************************************************* 
    'Nom         : PreInit
    '
    'Description : Surcharge de l'étape PreInit de l'unité affectée
    '******************************************************************************* 
    Public Overrides Function [PreInit]() As AssignedUnit.ReadyState
        Dim resultState As AssignedUnit.ReadyState
        Dim strApplicationProcessName As String
        '--
        TraceHelp.DebutTrace([GetType]().ToString(), "PreInit")
        Try
            'Vérifier les prérequis applicatifs
            resultState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' The application check runs first. A non-Ok state is returned as it is, so
            ' CommonTasks and the user-parameter save below are skipped and userParameters stays
            ' unset.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreInit")
                Return resultState
            End If

            'Mise en place du nom de l'application dans le gestionnaire de ressources
            'Par défaut le nom de l'application est le nom du fichier du programme.
            strApplicationProcessName = Me.Resources.ApplicationProcessName
            ' au101 starts as Nothing and is handed to CommonTasks together with the process name
            ' read from resources. It is not read again in this method; the user settings are
            ' saved only after CommonTasks returns.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            Call My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            'Sauvegarde des parametres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oExc As WindowsApplicationException
            ' Exceptions already of this type are rethrown with a bare Throw, which keeps their
            ' stack trace and error number. Only other exceptions are wrapped below.
            TraceHelp.FinTrace([GetType]().ToString(), "PreInit")
            Throw

        Catch oExc As Exception
            ' Any other failure is wrapped with the original as inner exception and tagged with
            ' AU4x8116_PreInit_Error, so the logged number identifies the step.
            Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
                                                 "initialisation de la classe : " & [GetType]().ToString(), oExc)
            With objExc
                '--
                .ErrorNumber = enuExceptionNumber.AU4x8116_PreInit_Error
            End With
            TraceHelp.FinTrace([GetType]().ToString(), "PreInit")
            Throw objExc
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "PreInit")
        ' Reached only when every check passed; the returned state comes from the base model's
        ' PreInit.
        Return MyBase.PreInit()
    End Function

    '******************************************************************************* 
    'Nom         : Init
    '
    'Description : Surcharge de l'étape Init de l'unité affectée
    '******************************************************************************* 
    Public Overrides Function [Init]() As AssignedUnit.ReadyState
        Dim objFileCopy As FileInfos
        Dim objFileInfos As FolderInfos
        TraceHelp.DebutTrace([GetType]().ToString(), "Init")
        Try
            ' The copy plan holds one file pair. The source folder comes from
            ' Paths.SourceFilePath, the destination folder from the default indexed property of
            ' Paths for these resources, and both file names come from the resource keys
            ' File_SourceName_1 and File_DestinationName_1.
            objFileInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            objFileCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFileInfos.FileInfosList.Add(objFileCopy)
            ' The copy must finish before Open, because the workbook is opened from the
            ' destination folder under the destination file name.
            frm.FileCopy(objFileInfos)

            'Création du workbook
            Dim oWB As Xl.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened workbook the active one. InitComplete and Test both reach the
            ' workbook through ActiveWorkbook, so they depend on it still being active.
            oWB.Activate()

            If Not oWB Is Nothing Then
                ' Maximizes the active Excel window so the learner starts on a full-size view of
                ' the working file.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder that the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "Init")
            Throw

        Catch oExc As Exception
            Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation " & _
                                                "de la classe : " + [GetType]().ToString(), oExc)
            With objExc
                '--
                .ErrorNumber = enuExceptionNumber.AU4x8116_Init_Error
            End With
            TraceHelp.FinTrace([GetType]().ToString(), "Init")
            Throw objExc

        Finally
            ' Finally runs on every exit from the Try, including the rethrows above, so this
            ' end-of-trace entry is written whenever Init leaves the block.
            objFileCopy = Nothing
            TraceHelp.FinTrace([GetType]().ToString(), "Init")
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function

    '******************************************************************************* 
    'Nom         : InitComplete
    '
    'Description : Surcharge de l'étape InitComplete de l'unité affectée.
    '******************************************************************************* 
    Public Overrides Function [InitComplete]() As AssignedUnit.ReadyState
        Dim oWB As Xl.Workbook = Nothing
        TraceHelp.DebutTrace([GetType]().ToString(), "InitComplete")
        Try
            ' Relies on the workbook opened and activated in Init being the active one at this
            ' point; no path or name is checked here.
            oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

            '****************************************
            'Traitement : Création des commentaires
            '****************************************
            With workbookManager.CommentCells
                ' Each entry pairs an integer key with a cell address, here D11 under keys 1 and
                ' 2. The same list is later handed to IsCommentOK in PreTest, so a change here
                ' changes what PreTest expects.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Resources, oWB, workbookManager.CommentCells)

            '************************************************
            'Traitement : Définir les cellules actives
            '************************************************
            With workbookManager.ActiveCells
                ' Key 2 is paired with A1 and key 1 with B12, and the whole list goes to
                ' ActiveCell. PreTest does not read this list back.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B12"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, oWB, workbookManager.ActiveCells)

            '****************************************************************
            'Traitement : Récupérer le nombre de feuilles du workbook
            'Ajouter le nom de la feuille active dans une collection
            '****************************************************************
            workbookManager.SheetsCount = oWB.Sheets.Count
            ' Sheets is 1-based in the Excel object model, so the loop runs from 1 to Count. The
            ' cast to Worksheet fails on a chart sheet, and that failure lands in the generic
            ' catch below. The collected names feed IsSheetsNameOK and the count feeds
            ' IsSheetNumberOK, and the Save that follows writes the new comments to the file.
            For intIndex As Integer = 1 To oWB.Sheets.Count
                workbookManager.SheetsNames.Add(CType(oWB.Sheets(intIndex), Xl.Worksheet).Name)
            Next intIndex

            '**********************************************
            'Enregistrer les modifications dans le workbook
            '**********************************************
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "InitComplete")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_InitComplete_Error
            ' Unlike PreInit and Init, this step also writes the wrapped exception to
            ' Trace.TraceError before rethrowing it.
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "InitComplete")
            Throw objExc

        Finally
            ' Only the local reference is cleared; the workbook itself stays open for the learner.
            oWB = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '******************************************************************************* 
    'Nom         : PreTest
    '
    'Description : Surcharge de l'étape PreTest de l'unité affectée
    '******************************************************************************* 
    Public Overrides Function [PreTest]() As AssignedUnit.ReadyState
        Dim resultState As AssignedUnit.ReadyState
        Dim oWB As Xl.Workbook = Nothing
        TraceHelp.DebutTrace([GetType]().ToString(), "PreTest")
        Try
            '****************************************************************************
            'Traitement: Vérifier s'il y a déjà une fenetre d'affichage pouvant empecher 
            'le déroulement du test.
            '****************************************************************************
            resultState = My.Component.PreTest.CommonTasks(Resources)
            ' Every check below follows the same pattern. The first non-Ok state is returned at
            ' once, so a check runs only when all earlier ones passed, and the order decides which
            ' failure is reported.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If


            '****************************
            'Activer la fenêtre Excel
            '*****************************
            My.Component.ApplicationManager.Activate()

            '*******************************************
            'Traitement : Vérifier si Excel a le focus
            '*******************************************
            resultState = My.Component.PreTest.IsInEditMode(Resources)
            ' Runs after Excel is activated, so the edit-mode check sees the Excel window brought
            ' forward.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************
            'Traitement : Récupérer workbook
            '******************************
            resultState = My.Component.PreTest.GetWorkBook(Resources, oWB, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' oWB starts as Nothing and is assigned only through this call. The later checks read
            ' oWB.Sheets, oWB.ActiveSheet and oWB.Theme, so they depend on this call returning Ok.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '*******************************************
            'Traitement : Vérifier si le workbook est masqué
            '*******************************************
            resultState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' This check takes the destination file name from resources rather than the workbook
            ' object found above.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '*******************************************
            'Traitement : Vérifier si le workbook est actif
            '*******************************************
            resultState = My.Component.PreTest.IsWorkBookActive(Resources, oWB)
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier le nombre de feuilles dans le workbook
            '******************************************
            resultState = My.Component.PreTest.IsSheetNumberOK(Resources, oWB, workbookManager.SheetsCount)
            ' Compares against the SheetsCount captured in InitComplete. For example, if 3 sheets
            ' were recorded and the learner added a fourth, the check stops the test here.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier le nom de toutes les feuilles
            '******************************************
            resultState = My.Component.PreTest.IsSheetsNameOK(Resources, oWB, workbookManager.SheetsNames)
            ' Compares against the names collected in InitComplete, so renaming any sheet stops
            ' the test here.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifie que la 1ere sheet du workbook est la sheet active
            '******************************************
            resultState = My.Component.PreTest.IsSheetActive(Resources, CType(oWB.Sheets(1), Xl.Worksheet))
            ' Sheets(1) is the first sheet by position. The check fails if another sheet is left
            ' active.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier si les commentaires existent
            '******************************************
            resultState = My.Component.PreTest.IsCommentOK(Resources, oWB, workbookManager.CommentCells)
            ' Uses the same CommentCells list whose comments were created in InitComplete.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier que la cellule A1 est vide
            '******************************************
            resultState = My.Component.PreTest.IsEmptyCell(Resources, CType(oWB.ActiveSheet, Xl.Worksheet), {"A1"})
            ' A1 is read from ActiveSheet. Because the previous check has just confirmed that the
            ' first sheet is active, this is A1 of sheet 1, the same cell that Test later grades.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier si le thème existe dans le workbook
            '******************************************
            resultState = My.Component.PreTest.isThemeOK(Resources, oWB.Theme)
            ' The theme object is read from oWB, so this check also relies on GetWorkBook having
            ' set it.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
                Return resultState
            End If

        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_PreTest_Error
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
            Throw objExc

        Finally
            oWB = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "PreTest")
        ' Reached only when every check passed; the returned state comes from the base PreTest.
        Return MyBase.PreTest()
    End Function

    '******************************************************************************* 
    'Nom         : Test
    '
    'Description : Surcharge de l'étape Test de l'unité affectée
    '******************************************************************************* 
    Public Overrides Function [Test](ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim mySheet As Xl.Worksheet = Nothing
        Dim myRange As Xl.Range = Nothing
        ' result is replaced with a new object before anything else. On the exception paths it
        ' keeps whatever defaults the constructor set.
        result = New AssignedUnit.Result()

        TraceHelp.DebutTrace([GetType]().ToString(), "Test")
        Try

            '*************************************
            'Traitement : Vérifier les attributs style de la cellule A1
            '*************************************
            mySheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Xl.Worksheet)
            ' Grading uses the first sheet of the active workbook, not the workbook reference from
            ' PreTest, because that reference was cleared in its Finally block.
            myRange = mySheet.Range("A1")

            '*************************************
            'Test D.1 : Vérifier si le style de la cellule est gras & italique
            '*************************************
            If (myRange.Font.Bold Is System.DBNull.Value) Or (myRange.Font.Italic Is System.DBNull.Value) Then
                ' Font.Bold or Font.Italic reads as DBNull when the cell has mixed formatting, for
                ' example when only part of its text is bold. That case scores 0 with
                ' Html_Response_B before the Boolean casts below, which could not convert DBNull.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace([GetType]().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************
            'Test D.2 : Vérifier si le style de la cellule est gras et italique
            '*************************************
            If Not CType(myRange.Font.Bold, Boolean) Or Not CType(myRange.Font.Italic, Boolean) Then
                ' Both values are plain Booleans here. A cell that is bold but not italic, or
                ' italic but not bold, scores 0 with Html_Response_SRF.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace([GetType]().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************
            'Test D.3 : Vérifier si la cellule est de couleur
            '*************************************
            If myRange.Font.Color Is System.DBNull.Value Then
                ' Color reads as DBNull when parts of the cell's text carry different colors; that
                ' case scores 0 with Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace([GetType]().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*************************************
            'Test D.4 : Vérifier si la cellule est de couleur 6369029
            '*************************************
            If Not myRange.Font.Color.ToString() = "6369029" Then
                ' Color comes back as a number, and its text form must equal 6369029 exactly. Any
                ' other value, even a close one, scores 0 with Html_Response_D.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace([GetType]().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '***************************************
            'Test E: Vérifier que la cellule B1 et A2 ne possèdent pas d'attributs de style
            '***************************************
            If ModifyAttributes(mySheet, {"B1", "A2"}) OrElse ModifyColor(mySheet, {"B1", "A2"}) Then
                ' OrElse stops at the first True, so ModifyColor runs only when ModifyAttributes
                ' found no bold or italic in B1 and A2. Either check reporting True gives
                ' Html_Response_E.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace([GetType]().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'OK
            result.Score = 100
            ' Reached only when every check passed: the score is 100 and the message is the
            ' resources' well-done text.
            result.Message = Resources.HtmlWellDone

        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "Test")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_Test_Error
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "Test")
            Throw objExc

        Finally
            mySheet = Nothing
            myRange = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "Test", "Ok")
        ' Every path that does not throw returns an Ok state. A failed grade is expressed only
        ' through result.Score and result.Message.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '******************************************************************************* 
    'Nom         : TestComplete
    '
    'Description : Surcharge de l'étape TestComplete de l'unité affectée
    '******************************************************************************* 
    Public Overrides Function [TestComplete]() As AssignedUnit.ReadyState
        Dim resultState As AssignedUnit.ReadyState
        Dim closeState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType]().ToString(), "TestComplete")
        Try
            '*******************************************************
            'Traitement: Tâches communes à toutes les modules
            '(1) - Vérifier si Excel a le focus
            '(2) - Prendre capture d'écran
            '*******************************************************
            resultState = My.Component.TestComplete.CommonTasks(Resources)
            ' A non-Ok state from the common tasks ends the step. When that state is None, files
            ' in the working and template folders are closed first, and if that closing fails, its
            ' state is returned in place of the original one.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si VBS: Fermer tous les fichiers se trouvant dans le répertoire:
                'c:\Documents and Settings\l'utilisateur courant\Mes Documents\Jalralor
                If resultState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
                Return resultState
            End If

            '******************************************
            'Traitement : Vérifier si Excel a le focus
            '******************************************
            resultState = My.Component.PreTest.IsInEditMode(Resources)
            ' Reuses the PreTest edit-mode check. A non-Ok state here returns before any file is
            ' closed or any user setting is restored.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
                Return resultState
            End If

            '**************************************
            'Traitement : Fermer le fichier de travail
            '**************************************
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            '******************************************
            'Traitement : Fermer tous les autres fichiers
            '(PowerPoint, Word, Visio, Excel) ouverts par l'utilisateur
            '******************************************
            resultState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The preceding CloseWorkingFile call is not checked. Only the state from
            ' CloseOtherFiles can stop the step at this point, and that stop also skips the
            ' restore of user settings.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
                Return resultState
            End If

            '***************************************************
            'Traitement: Restauration des parametres utilisateur
            '***************************************************
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '**************************************************************************
            'Traitement: Fermer tous les fichiers de test (si le stagiaire a ouvert 
            'lui-même le fichier se trouvant dans le répertoire Jalralor)
            '**************************************************************************
            resultState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Same folder-closing call as in the None branch above, now on the normal path after
            ' the user settings are restored. A non-Ok state here is returned and skips the base
            ' TestComplete.
            If resultState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
                Return resultState
            End If
        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_TestComplete_Error
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
            Throw objExc
        End Try

        TraceHelp.FinTrace([GetType]().ToString(), "TestComplete")
        ' Reached only when every closing step returned Ok; the returned state comes from the base
        ' TestComplete.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Function"

    '*******************************************************************************
    'Nom               : ModifyColor	
    '
    'Description       : Retourne true s'il y a des cellules possédant une couleur de police
    '*******************************************************************************
    Private Function ModifyColor(ByVal sheet As Xl.Worksheet, ByVal refRange As String()) As Boolean
        Dim myRange As Xl.Range = Nothing
        Dim myCell As Xl.Range = Nothing
        TraceHelp.DebutTrace([GetType]().ToString(), "ModifyColor")
        Try
            ' Each address may name one cell or a block, and every cell in it is visited. The
            ' first cell whose color is DBNull or anything other than 0 returns True at once. For
            ' example, B1 at 0 and A2 at a non-zero value return True on A2, while both at 0
            ' return False.
            For Each stRange As String In refRange
                myRange = sheet.Range(stRange)
                ' Enumerating a Range yields its cells one by one. myCell is declared outside the
                ' loop so that Finally can clear it.
                For Each myCell In myRange
                    If (myCell.Font.Color Is System.DBNull.Value) Then
                        TraceHelp.FinTrace([GetType]().ToString(), "ModifyColor", Boolean.TrueString)
                        Return True
                    ElseIf Not myCell.Font.Color.ToString() = "0" Then
                        TraceHelp.FinTrace([GetType]().ToString(), "ModifyColor", Boolean.TrueString)
                        Return True
                    End If
                Next
            Next
        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "ModifyColor")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la vérification de la couleur de la cellule" & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_ModifyColor_Error
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "ModifyColor")
            Throw objExc

        Finally
            ' Clears the local references on every exit, including the early True returns inside
            ' the loop.
            myRange = Nothing
            myCell = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "ModifyColor", Boolean.FalseString)
        ' False only when no cell in any listed address was flagged; an empty refRange array also
        ' gives False.
        Return False
    End Function

    '*******************************************************************************
    'Nom               : ModifyAttributes
    '
    'Description       : Retourne true s'il y a des cellules possédant des attributs gras ou italique
    '*******************************************************************************
    Private Function ModifyAttributes(ByVal sheet As Xl.Worksheet, ByVal refRange As String()) As Boolean
        Dim myRange As Xl.Range = Nothing
        Dim myCell As Xl.Range = Nothing
        TraceHelp.DebutTrace([GetType]().ToString(), "ModifyAttributes")
        Try
            ' Walks every listed address and every cell within it in order, stopping at the first
            ' cell that is flagged.
            For Each stRange As String In refRange
                myRange = sheet.Range(stRange)
                For Each myCell In myRange
                    ' DBNull is tested first, because converting DBNull to Boolean would throw; a
                    ' cell with mixed bold or italic formatting therefore counts as modified.
                    If (myCell.Font.Bold Is System.DBNull.Value) Or (myCell.Font.Italic Is System.DBNull.Value) Then
                        TraceHelp.FinTrace([GetType]().ToString(), "ModifyAttributes", Boolean.TrueString)
                        Return True
                    ElseIf CType(myCell.Font.Bold, Boolean) Or CType(myCell.Font.Italic, Boolean) Then
                        TraceHelp.FinTrace([GetType]().ToString(), "ModifyAttributes", Boolean.TrueString)
                        Return True
                    End If
                Next
            Next
        Catch oExc As WindowsApplicationException
            TraceHelp.FinTrace([GetType]().ToString(), "ModifyAttributes")
            Throw

        Catch oExc As Exception
            Dim objExc As WindowsApplicationException

            objExc = New WindowsApplicationException("Une erreur est survenue durant la vérification des attributs gras et italique" & [GetType]().ToString(), oExc)
            objExc.ErrorNumber = enuExceptionNumber.AU4x8116_ModifyAttributes_Error
            Trace.TraceError("Error : " & objExc.ToString())
            TraceHelp.FinTrace([GetType]().ToString(), "ModifyAttributes")
            Throw objExc

        Finally
            myRange = Nothing
            myCell = Nothing
        End Try
        TraceHelp.FinTrace([GetType]().ToString(), "ModifyAttributes", Boolean.FalseString)
        ' False only when every cell of every address is neither bold nor italic.
        Return False
    End Function

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Eight consecutive codes, one for each step and helper catch block. They must stay unique so
    ''' that a logged ErrorNumber points to a single method.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8116_PreInit_Error = 64509736
        AU4x8116_Init_Error = 64509737
        AU4x8116_InitComplete_Error = 64509738
        AU4x8116_PreTest_Error = 64509739
        AU4x8116_Test_Error = 64509740
        AU4x8116_TestComplete_Error = 64509741
        AU4x8116_ModifyAttributes_Error = 64509742
        AU4x8116_ModifyColor_Error = 64509743
    End Enum
#End Region
End Class
