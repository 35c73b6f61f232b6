' Runs one graded Excel exercise as a plugin unit whose phases run in order: PreInit checks the
' environment and saves the user's settings, Init copies the exercise workbook and template
' sources into working folders and opens the workbook maximized, and InitComplete puts a comment
' on K50, selects A1, saves, and records when the save happened. Test then checks that an open
' Thor.xltx template exists, was written after that save, and carries the expected note on K50,
' and it scores 100 or 0 with a message. TestComplete closes the files and restores the saved
' settings. Three fields carry state between phases, and every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

#End Region

Friend Class AU4x8803
    Inherits AssignedUnitModel

#Region " Enum "

    ''' <summary>
    ''' Error numbers set on the wrapping exception, one per phase, so a logged failure shows which
    ''' phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8803_PreInit_Error = 64510675
        AU4x8803_Init_Error = 64510676
        AU4x8803_InitComplete_Error = 64510677
        AU4x8803_PreTest_Error = 64510678
        AU4x8803_Test_Error = 64510679
        AU4x8803_TestComplete_Error = 64510681
    End Enum

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Captured in PreInit and given back in TestComplete, so the user's own settings survive the
    ''' exercise; it stays Nothing if PreInit failed before saving them.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the cell lists that InitComplete passes to the comment and active-cell helpers;
    ''' TestComplete sets it to Nothing.
    ''' </summary>
    Private workbookManager As New WorkbookManager()
    ''' <summary>
    ''' Last write time of the working workbook right after InitComplete saves it; Test uses it as
    ''' the baseline the user's template must be newer than, so InitComplete must run before Test.
    ''' </summary>
    Private fileProgramSaveDate As DateTime

#End Region

#Region "Properties"

    ''' <summary>
    ''' Get/Set the Paths Object
    ''' </summary>
    ''' <value>Paths</value>
    ''' <returns>Paths</returns>
    Protected Property Paths() As Component.Paths
        Set(ByVal pioValue As Component.Paths)
            MyBase.pioPaths = pioValue
        End Set
        Get
            Return MyBase.pioPaths
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#End Region

#Region "Methods"

#Region "Phase de pré-initialisation"

    ''' <summary>
    ''' A failed common check is returned to the caller as it is, and the base PreInit is not called
    ''' in that case.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim Resultat As Client.Plugin.Base.AssignedUnit.ReadyState

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Every exit path, including the early return and both catch blocks, closes the trace that
        ' DebutTrace opened.
        Try


            ' 'Effectuer les tests communs (Environnement pertinent, erreur de prérequis, en apprentissage libre, EIL non démarré, etc...)
            Resultat = My.Component.PreInit.IsValidApplication(Resources)
            ' Only an Ok state goes on; any other state, such as a bad environment or a failed
            ' prerequisite, ends the phase with that state.
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Resultat
            End If

            Dim processName As String = Resources.ApplicationProcessName

#Region "CommonTasks Traitement non spécifique à une unité d'activité"
            'Récupérer les commandes menu 
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is passed in as Nothing, and the result of CommonTasks is not checked here.
            My.Component.PreInit.CommonTasks(processName, au101)
#End Region


            'Sauvegarder les paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Only non-plugin exceptions reach this block and get the PreInit number; a
            ' WindowsApplicationException thrown deeper keeps its own number through the plain
            ' Throw above.
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit supplies the final state only after the common checks passed and the
        ' settings were saved.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Phase d'initialisation"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The first copy takes File_SourceName_1 from the source folder and writes it as
            ' File_DestinationName_1, which is the working file that is opened below.
            Dim fConfig As New Client.Plugin.Base.Component.FolderInfos
            fConfig.SourceFolder = Paths.SourceFilePath
            ' The destination is Paths(Resources), the folder CloseAllFilesInJalralorFolders
            ' later clears.
            fConfig.DestinationFolder = Paths(Resources)

            FileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fConfig.FileInfosList.Add(FileInfos)

            ' The copy must finish before Workbooks.Open, because the open uses the destination
            ' name in the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(fConfig)

            ' The second copy fills the template folder from the same source folder with no file
            ' list of its own; Test later looks for the user's Thor template in this folder.
            Dim templateFolder As New Client.Plugin.Base.Component.FolderInfos
            templateFolder.SourceFolder = Paths.SourceFilePath
            templateFolder.DestinationFolder = Paths.TemplateFolder(Resources)
            Client.Plugin.Base.Component.FileSystem.FileCopy(templateFolder)

            ' The path is built from File_DestinationName_1, the same name used for the copy, so
            ' the two resource keys must stay in step.
            Dim newWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            newWorkbook.Activate()

            ' When the workbook opened, the active Excel window is maximized before the final
            ' tasks run.
            If newWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Tâches finales
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Drops the local reference on every exit, whether Init succeeded or threw.
            FileInfos = Nothing
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "Traitement complémentaire de l'initialisation"

    ''' <summary>
    ''' Works on whatever workbook is active, so it depends on Init having opened and activated the
    ''' working file just before.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim excelApp As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            excelApp = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Test reads the note on K50 of the user's template and compares it with
            ' Comment_General, so this address must match the one checked there.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K50"))
            My.Component.InitComplete.CreateComment(Resources, excelApp, workbookManager.CommentCells)
            ' Registers A1 so the working sheet starts with that cell selected.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, excelApp, workbookManager.ActiveCells)


            ' The save comes before the timestamp is read, so fileProgramSaveDate reflects the
            ' file as left by setup and not an earlier copy.
            excelApp.Save()
            ' For example, if this save stamps 10:00:00, a Thor.xltx written at 10:00:00 or
            ' earlier fails Test with Html_Response_C, and one written at 10:00:05 passes that
            ' check.
            fileProgramSaveDate = IO.File.GetLastWriteTime(excelApp.FullName)

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            ' Releases the workbook reference on every exit path.
            excelApp = Nothing
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Phase de préparation d'un test"

    ''' <summary>
    ''' Runs the common checks first, then makes sure Excel is not in cell edit mode; the first
    ''' state that is not Ok is returned and the base PreTest is skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState


        Dim Resultat As Client.Plugin.Base.AssignedUnit.ReadyState

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Effectuer les tests communs (Environnement pertinent, erreur de prérequis, en apprentissage libre, EIL non démarré, etc...)
            Resultat = My.Component.PreTest.CommonTasks(Resources)
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Resultat
            End If

            'Renvoie class active (fichiers ouverts) si nécessaire
            My.Component.ApplicationManager.Activate()
            ' Activate runs before the check so the edit-mode test applies to Excel brought to the
            ' front.
            Resultat = My.Component.PreTest.IsInEditMode(Resources)
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Resultat
            End If

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest gives the final state only after both checks passed.
        Return MyBase.PreTest

    End Function

#End Region

#Region "Tir du testeur"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Tir du testeur
    ''' </summary>
    ''' <param name="result">Objet de retour du testeur, dans lequel l'utilisateur
    ''' renseignera les informations du test</param>
    ''' <returns>Etat du test</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Set only when an open workbook matches the template path; the Nothing check below relies
        ' on that.
        Dim excelApp As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim localPath As String = String.Empty
        Dim localPathOldTemplate As String = String.Empty
        Dim localPathVeryOldTemplate As String = String.Empty

        ' A fresh result is handed back through the ByRef parameter before anything can fail, so
        ' every return below fills Score and Message on it.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Three candidate files in the template folder: the expected .xltx, plus .xlt and
            ' .xltm, which only select the message when the .xltx is missing.
            localPath = IO.Path.Combine(Paths.TemplateFolder(Resources), "Thor.xltx")
            localPathOldTemplate = IO.Path.Combine(Paths.TemplateFolder(Resources), "Thor.xlt")
            localPathVeryOldTemplate = IO.Path.Combine(Paths.TemplateFolder(Resources), "Thor.xltm")

            ' The checks run in a fixed order, and the first failure sets score 0 with its
            ' message; failures of the exercise still return Ok, because they are grades and not
            ' errors.
            If IO.File.Exists(localPath) = False Then

                ' A template saved under the other extensions gets Html_Response_E; with no
                ' template file at all the answer is Html_Response_SRF.
                If IO.File.Exists(localPathOldTemplate) Or IO.File.Exists(localPathVeryOldTemplate) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Excel collections start at 1, so the loop runs from 1 to Count and stops at the
            ' first workbook that matches.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count
                ' The workbook path is normalized and lowercased, and the expected suffix is also
                ' lowercased, so the match ignores case; for a templates folder named T, the
                ' suffix is t\thor.xltx.
                If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks.Item(i).FullName, Resources, "")).ToLower.EndsWith(IO.Path.Combine(Resources.GetBaseStringValue("Templates_Folder").ToLower, "thor.xltx")) Then
                    excelApp = My.Component.ApplicationManager.Application.Workbooks.Item(i)
                    Exit For
                End If
            Next

            ' The template file exists on disk, but no open workbook is that template, which gives
            ' Html_Response_B.
            If excelApp Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A template no newer than the setup save is treated as not saved during the exercise;
            ' if InitComplete never ran, the baseline is DateTime.MinValue and this check passes
            ' for any file.
            If (System.IO.File.GetLastWriteTime(localPath) <= fileProgramSaveDate) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' VB evaluates the comparisons left to right, so the condition is (NoteText =
            ' Comment_General) = False, which is true when the note on K50 of the template's
            ' active sheet differs from the expected text.
            If CType(CType(excelApp.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Range("K50"), Microsoft.Office.Interop.Excel.Range).NoteText() = Resources.GetStringValue("Comment_General") = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            excelApp = Nothing
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test always returns Ok on normal exit; the grade goes back in result, not in the ready
        ' state.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Complètement du test"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Complétement du test
    ''' </summary>
    ''' <returns>Etat du test</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'Entrée dans la fonction
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' The order below is fixed: common checks, edit mode, closing the Thor workbooks and the
        ' working file, closing other files, restoring settings, and finally clearing both working
        ' folders.
        Try
            'Tests communs (Environnement pertinent, erreur de prérequis,
            Dim Resultat As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            'Si le résultat est différent de OK 
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si on est inférieur à OK, c'est que c'est Completed
                If Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les fichiers dans c:\jalralor\office\fichiers ET c:\jalralor\office\gabarits
                    Dim closeResultat As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' When the common check gives None, both working folders are closed first, and
                    ' a failure of that step takes precedence over the None state.
                    If Not closeResultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin de fonction
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResultat
                    End If
                End If
                'Sinon ou Completed, complétement du test FONCTION
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any state other than Ok, including None after a successful close, ends the phase
                ' without the specific closing steps or the base call.
                Return Resultat
            End If

            'Renvoie class active (fichiers ouverts) si nécessaire
            Resultat = My.Component.PreTest.IsInEditMode(Resources)
            ' Files cannot be closed while a cell is being edited, so a state that is not Ok stops
            ' before any close.
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Resultat
            End If

            'Tâches spécifiques 
            ' 1/ Fermeture de tous fichiers "Thor*"
            My.Component.TestComplete.CloseAllFilesWithName("Thor")
            ' 2/ Fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            'Fermer tous les autres fichiers (sauf si fermé ci-dessus quand on est dans un process en mode test)
            Resultat = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A state from CloseOtherFiles that is not Ok returns before the user's settings are
            ' restored.
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Resultat
            End If
            'Rétablir les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Car on a ouvert FichiersExercices et Gabarits
            'Fermeture de tous les fichiers dans c:\jalralor\office\fichiers ET c:\jalralor\office\gabarits
            Resultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The folder close comes after settings are restored, so a failure here still leaves
            ' the user's parameters back in place.
            If Not Resultat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de fonction
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Resultat
            End If

        Catch ex As WindowsApplicationException
            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'On remonte l'exception existante
            Throw
        Catch ex As Exception
            'On remonte une nouvelle exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ' A WindowsApplicationException from any close or restore step passes through
            ' unchanged; anything else is reported under the TestComplete number.
            newEx.ErrorNumber = enuExceptionNumber.AU4x8803_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)

            'Fin de fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        Finally
            ' Runs on every exit, including the early returns, so InitComplete cannot use the cell
            ' lists on this instance after TestComplete.
            workbookManager = Nothing
        End Try

        'Fin de fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete gives the final state only after every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
