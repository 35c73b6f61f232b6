' Drives one Word exercise through its lifecycle phases, from preparing a working copy of a source
' document to grading how the learner formatted the first table and then cleaning up. PreInit
' validates the installation, empties the source folder, runs common tasks and stores the user's
' parameters in a field. Init copies the source file to the working folder, opens it in Word,
' keeps the Document in a field and applies the saved parameters. PreTest checks the application,
' document, bookmarks and table, Test scores the first table's row alignment, and TestComplete
' restores the settings and closes files. Each phase passes WindowsApplicationException through
' unchanged and wraps any other exception with a phase-specific error number.
Option Explicit On 
Option Strict On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports Wd = Microsoft.Office.Interop.Word
Imports System.Drawing

''' <summary>
''' Overrides each lifecycle phase of AssignedUnitModel. Shared state ties the phases to an order:
''' userParameters is set in PreInit and read in Init and TestComplete, and document is set in Init,
''' used by PreTest and Test, and cleared at the end of Test.
''' </summary>
Friend Class AU3x8508
    Inherits AssignedUnitModel


#Region "Variables globales"
    ' UserParameters
    Private userParameters As UserParameters
    ' Fichier courant
    Private document As Wd.Document = Nothing
#End Region

    ''' <summary>
    ''' Error numbers put on the wrapped exceptions, one per phase, with consecutive values.
    ''' Changing a value changes the number reported for that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8508_PreInit_Error = 74521724
        AU3x8508_Init_Error = 74521725
        AU3x8508_InitComplete_Error = 74521726
        AU3x8508_PreTest_Error = 74521727
        AU3x8508_Test_Error = 74521728
        AU3x8508_TestComplete_Error = 74521729
    End Enum


    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim aReturn As Guid
            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''

            Return aReturn
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the typed Paths from this namespace by casting the base pioPaths
    ''' field. CType throws if the base holds a different type, and inside a phase that exception
    ''' would be wrapped with that phase's error number.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(MyBase.pioPaths, Paths)
        End Get
        Set(ByVal Value As Paths)
            MyBase.pioPaths = Value
        End Set
    End Property


    ''' <summary>
    ''' Runs the setup steps in a fixed order. The installation check comes first so a bad install
    ''' stops the phase before any folder is emptied. The user parameters are captured last, and
    ''' Init and TestComplete depend on them.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim aReturn As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ' Test the validity of the application installation
            aReturn = My.Component.PreInit.IsValidApplication(Resources)
            ' Returns the failing ReadyState as is, so the caller sees why. The source folder is
            ' left untouched and userParameters stays unset.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return aReturn
            End If

            '  L'initialisation
            ' Vider le répertoire
            FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))
            ' Effectuer les tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)
            ' Sauvegarder les paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''   
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged so
            ' it keeps its own ErrorNumber. Only the trace is closed here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped, with the original kept as the inner exception, and
            ' stamped with this phase's number before it is logged and rethrown.
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_PreInit_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myPublicException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class's PreInit result is returned, not aReturn from the
        ' installation check.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source document into the working folder, opens the copy and stores it in the
    ''' document field. The copy must finish before Open, because Open reads the destination path.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim aFileInfos As FileInfos
        Try

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ' Charger les fichiers
            Dim aFolderInfos As New FolderInfos
            ' Builds a single copy job: one file pair, both names taken from resource keys, going
            ' from the source file path to the working folder.
            aFolderInfos.SourceFolder = Paths.SourceFilePath
            aFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            aFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            aFolderInfos.FileInfosList.Add(aFileInfos)

            FileSystem.FileCopy(aFolderInfos)

            ' Opens the file using the same destination-name key used for the copy, so the opened
            ' path matches the copied file. PreTest and Test read the document this stores.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the opened copy Word's active document before the initial-view and parameter
            ' steps run.
            document.Activate()
            ' Gestion des paramètres Initiaux	
            My.Component.Init.ManageInitialView(Paths)
            ' Uses the userParameters captured in PreInit, so PreInit must have run first.
            My.Component.Init.SaveParamDocument(userParameters)
            ' Tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_Init_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myPublicException
        Finally
            ' Clears the local in every case, whether the phase succeeds or throws.
            aFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Does no work of its own. It only traces, maps exceptions with its own error number and
    ''' returns the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ' Rien à mettre ici


            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_InitComplete_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myPublicException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in sequence and returns the first ReadyState that is not Ok, so later checks
    ''' never run on a state already rejected. Word is re-activated before the document is fetched.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim aReturn As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ''''''''''''''''''''''''''''''''''''''''' 
            ''' Vérifier que l'application n'a pas été modifiée
            ''' - Vérifier que l'application a été lancée
            ''' - Recupèrer le document de travail
            ''' - Verifier que le fichier n'a pas été modifié
            ''' - Verifier que l'affichage de Windows n'a pas été modifié
            ''' - Verifier la présence des signets
            ''' - Verifier la structure du tableau
            ''''''''''''''''''''''''''''''''''''''''' 

            ' Vérifier que l'application n'a pas été modifiée
            aReturn = My.Component.PreTest.CommonTasks(Resources, False)
            ' When the common application check fails, Word is not re-activated and the document
            ' is not looked up.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            ' Re - sélectionner l'application
            My.Component.ApplicationManager.Activate()

            ' Recupèrer le document de travail
            aReturn = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the document field together with the expected working-file path
            ' built from the same resource key as Init.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            ' vérifier que l'application est active
            aReturn = My.Component.PreTest.IsDocumentActive(Resources, document)
            ' The active-document check runs only after GetDocument has returned Ok for the same
            ' field.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            ' Verifier que le fichier n'a pas été modifié
            aReturn = My.Component.PreTest.ViewIncorrect(Resources)
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            ' - Verifier la presence des signets
            aReturn = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01")
            ' Both bookmark names are passed in one call, and a non-Ok state stops PreTest before
            ' the table check.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            ' - Verifier la structure du tableau
            aReturn = My.Component.PreTest.structureTableOk(Resources, document, 1, 1, 3, 3, 9)
            ' Test then indexes Tables(1) and rows 1 to 3 directly, so a failure here stops the
            ' run before those lookups happen.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return aReturn
            End If

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_PreTest_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myPublicException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when every check returned Ok, and it yields the base class's PreTest
        ' result.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test du d'activité
    ''' </summary>
    ''' <param name="result">Objet Result avec la variable cut initialisée à nothing</param>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The ByRef result is replaced at once with a new Result, so anything the caller passed in
        ' is discarded. The grade travels in result, and on every branch the ReadyState returned
        ' is Ok.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ' Methode 2 
            '   - verification d'erreure courantes
            '   - verification du score de chaque action

            ' Verification d'erreurs

            If document.Tables(1).Rows(1).Cells.VerticalAlignment <> Wd.WdCellVerticalAlignment.wdCellAlignVerticalCenter And _
                document.Tables(1).Rows(1).Range.ParagraphFormat.Alignment <> Wd.WdParagraphAlignment.wdAlignParagraphCenter Then
                ' Actions B et C sans les 2
                result.Score = 0
                ' First branch: row 1 is centred neither vertically nor horizontally. And
                ' evaluates both sides. When row 1 mixes centred and other paragraphs, Word
                ' reports an undefined paragraph alignment, which counts as not centred here.
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                ' The trace end carries the chosen response key, so logs show which branch scored
                ' the attempt.
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf document.Tables(1).Rows(1).Cells.VerticalAlignment <> Wd.WdCellVerticalAlignment.wdCellAlignVerticalCenter Then
                ' Action B sans aucune
                result.Score = 0
                ' Reached only when row 1 has centred paragraphs but its cells are not vertically
                ' centred.
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf document.Tables(1).Rows(1).Range.ParagraphFormat.Alignment <> Wd.WdParagraphAlignment.wdAlignParagraphCenter Then
                ' Action C sans aucune
                result.Score = 0
                ' Example: row 1 vertically centred but left aligned fails the first two tests,
                ' lands here and gets the Html_Response_C message with score 0.
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                ' verifie que autre parties pas modifié
            ElseIf document.Tables(1).Rows(2).Cells.VerticalAlignment = Wd.WdCellVerticalAlignment.wdCellAlignVerticalCenter Or _
                document.Tables(1).Rows(3).Cells.VerticalAlignment = Wd.WdCellVerticalAlignment.wdCellAlignVerticalCenter Or _
                document.Tables(1).Rows(2).Range.ParagraphFormat.Alignment = Wd.WdParagraphAlignment.wdAlignParagraphCenter Or _
                document.Tables(1).Rows(3).Range.ParagraphFormat.Alignment = Wd.WdParagraphAlignment.wdAlignParagraphCenter Then

                ' Row 1 is correct, but a change also reached rows 2 or 3. Any one of the four
                ' centred settings is enough, and Or evaluates all four.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' Full score only when row 1 is centred both ways and neither row 2 nor row 3 is
                ' centred either way.
                result.Score = 100
                ' This branch does not return, so execution falls through to the Ok return after
                ' the Try block.
                result.Message = Resources.HtmlWellDone
            End If

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_Test_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myPublicException
        Finally
            ' Runs on every exit, including the early branch returns and the exceptions, so after
            ' Test the field no longer holds the Word document.
            document = Nothing

        End Try

        ' Reached only from the full-score branch, because every other branch has already
        ' returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores and closes in sequence, returning the first non-Ok state. User parameters are
    ''' restored only after the working file and other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim aReturn As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE BELOW
            ''''''''''''''''''''''''''''''''''''''' 

            ''''''''''''''''''''''''''''''''''''''''' 
            ''' Effacer les reglages du document
            ''' Forcer la fermeture du document
            ''' Fermer tous les autres fichiers
            ''' Restaurer les paramètres utilisateur
            ''''''''''''''''''''''''''''''''''''''''' 

            ' Vérifier que l'application n'a pas été modifiée
            aReturn = My.Component.TestComplete.CommonTasks(Resources, False)
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common checks still closes every file in the working and
                ' source folders before returning.
                If aReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Erreur sur TUE (on ferme les fichiers)
                    Dim aCloseReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    ' If that close fails, its state is returned instead of the original one.
                    If aCloseReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return aCloseReturn
                    End If
                End If
                ' On sort le message d'erreur.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returning here skips all the restore and close steps below.
                Return aReturn
            End If

            ' Effacer les reglages du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Forcer la fermeture du fichier du repertoire de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermer tous les autres fichiers
            aReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The results of RestoreParamDocument and CloseWorkingFile are not checked, but a
            ' failure here returns before the user parameters are restored.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReturn
            End If

            ' Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Avant de lancer les tâches communes, il faut s'assurer qu'aucun fichiers ne soit ouvert
            ' Toujours par sécurité
            aReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' Closes anything still open in the working or source folders before FinalTasks, even
            ' after the earlier closes.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReturn
            End If

            ' Effectuer les tâches communes
            aReturn = My.Component.TestComplete.FinalTasks(Resources)
            ' FinalTasks runs last, and only when every earlier close returned Ok.
            If aReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return aReturn
            End If

            '''''''''''''''''''''''''''''''''''''''
            ' YOUR CODE ABOVE
            '''''''''''''''''''''''''''''''''''''''
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myPublicException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myPublicException.ErrorNumber = CInt(enuExceptionNumber.AU3x8508_TestComplete_Error)
            Trace.TraceError("Error : " & myPublicException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myPublicException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Only reached when FinalTasks returned Ok, and it yields the base class's TestComplete
        ' result.
        Return MyBase.TestComplete
    End Function
End Class
