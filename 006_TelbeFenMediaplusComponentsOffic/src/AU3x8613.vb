Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Implementation = TelbeFen.Mediaplus.Client.Plugin.Base
Imports MsWord = Microsoft.Office.Interop.Word

''' <summary>
''' Word exercise step that the platform drives phase by phase: PreInit, Init, InitComplete,
''' PreTest, TestComplete. The fields below carry state from one phase to the next, so each
''' phase relies on the earlier ones having completed.
''' </summary>
Class AU3x8613
    Inherits AssignedUnitModel


#Region "Private Enum(s)"
    ''' <summary>
    ''' enumère les numéros d'exception de l'assigned unit
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value tags the exceptions wrapped in one phase's catch block, so the
        ''' ErrorNumber shows which phase failed. Keep the values distinct.
        ''' </summary>
        AU3x8613_PreInit_Error = 74521898
        AU3x8613_Init_Error = 74521899
        AU3x8613_InitComplete_Error = 74521900
        AU3x8613_PreTest_Error = 74521901
        AU3x8613_Test_Error = 74521902
        AU3x8613_TestComplete_Error = 74521903
    End Enum
#End Region

#Region "Private Const"
    ' Aucune const retrouvée
#End Region

#Region "Private Member(s)"
    ''' <summary>
    ''' contient les éventuels éléments déclarés et utilisés par l'ensemble des phases de l'AU
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. PreTest passes it on as is, so PreTest
    ''' expects Init to have run.
    ''' </summary>
    Private document As MsWord.Document = Nothing
#End Region

#Region "Public Property(ies)"

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property
#End Region

#Region "Protected Property(ies)"

    ''' <summary>
    ''' propriété protégée  du chemin d'accès aux dossiers source et cible
    ''' </summary>
    ''' <value>
    '''   objet contenenant les chemins d'accès vers les dossiers sources et cibles
    ''' </value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Declared Shadows, so this property only hides the base Paths. Code that holds a
            ' base-typed reference still reaches the base member, not this one.
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Public Methode(s)"

    ''' <summary>
    ''' effectue les opérations de la phase de préinitialisation
    ''' s'assure que tout est prêt pour la phase d'initialisation
    ''' </summary>
    ''' <remarks>
    ''' Appelée par la plate forme avant la Phase d'initialisation
    ''' </remarks>
    ''' <returns>
    '''    Un objet AU101.ReadyState
    '''    ReadyState=True : Réussite
    '''    ReadyState=False : Echec -> l'exercice ne peut pas dérouler
    ''' </returns>
    ''' <exception cref="WindowsApplicationException">lance une exception en cas de souci.</exception>
    Public Overrides Function PreInit() As Implementation.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The application is checked before anything on disk is touched. On a non-OK state
            ' the method returns before the source folder is emptied, and userParameters stays
            ' Nothing.
            Dim ready As Implementation.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If ready.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            ' Every run deletes all content of the source folder, before the common tasks and
            ' before the user parameters are saved.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(folder:=Me.Paths.SourceFolder(Me.Resources))

            'Appel des taches communes
            Dim processName As String = Me.Resources.ApplicationProcessName
            Dim resourceManager As Client.Plugin.Base.V1.AssignedUnit.ResourceManager = Me.Resources
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' The user parameters are saved only after this call succeeds. If it throws,
            ' userParameters keeps its previous value, which is Nothing on a first run.
            My.Component.PreInit.CommonTasks(processName, resourceManager, au101)


            'Sauvegarde des paramètres utilisateur 
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so the ErrorNumber set
            ' further down is kept. Only other exception types are wrapped with this phase's
            ' number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exceptiontoThrow As New WindowsApplicationException(message:="Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, innerException:=ex)
            exceptiontoThrow.ErrorNumber = enuExceptionNumber.AU3x8613_PreInit_Error
            Trace.TraceError("Error : " & exceptiontoThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exceptiontoThrow
        End Try
        ' The trace is closed on every exit path: early return, rethrow, wrap, and normal end.
        ' The state returned here comes from the base implementation, not from the checks
        ' above.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' effectue les opérations de la phase d'initialisation
    ''' Sont généralement effectuées les opérations suivantes :
    ''' - Backup du ou des fichiers avec éventuellement "copyfolder"
    ''' - Ouverture de l'exercice
    ''' </summary>
    ''' <remarks>
    ''' Appelée par la plate forme après la preinit
    ''' </remarks>
    ''' <returns>
    '''    Un objet AU101.ReadyState
    '''    ReadyState=True : Réussite
    '''    ReadyState=False : Echec -> l'exercice ne peut pas dérouler
    ''' </returns>
    ''' <exception cref="WindowsApplicationException">lance une exception en cas de souci.</exception>
    Public Overrides Function Init() As Implementation.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can reach it.
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Try
            ' Copy files from Source folder in Working folder
            Dim foldersInfo As New Client.Plugin.Base.Component.FolderInfos
            With foldersInfo
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            End With

            ' Two source/destination pairs are read from the resource keys ending in _1 and
            ' _2, then copied into the working folder in a single FileCopy call. Only the file
            ' named by File_DestinationName_1 is opened afterwards.
            fileInfo = New Client.Plugin.Base.Component.FileInfos(sourceName:=Me.Resources.GetStringValue("File_SourceName_1"), destinationName:=Me.Resources.GetStringValue("File_DestinationName_1"))
            foldersInfo.FileInfosList.Add(item:=fileInfo)
            fileInfo = New Client.Plugin.Base.Component.FileInfos(sourceName:=Me.Resources.GetStringValue("File_SourceName_2"), destinationName:=Me.Resources.GetStringValue("File_DestinationName_2"))
            foldersInfo.FileInfosList.Add(item:=fileInfo)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos:=foldersInfo)
            ' Open File
            With Me
                ' Opens the copy in the working folder, never the source file. PreTest builds
                ' the same path again from File_DestinationName_1, so the two expressions must
                ' stay in step.
                Me.document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            End With
            ' Later calls act on the active window and document, so this document has to be
            ' the active one before the view is set up.
            Me.document.Activate()

            ' Manage the "View"
            My.Component.Init.ManageInitialView(path:=Me.Paths)

            ' Save Parameters in document
            My.Component.Init.SaveParamDocument(userParameters:=Me.userParameters)

            ' Runs last, after the view is set and the parameters are saved in the document.
            My.Component.Init.FinalTasks(resources:=Me.Resources, path:=Me.Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exceptiontoThrow As New WindowsApplicationException(message:="Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, innerException:=ex)
            exceptiontoThrow.ErrorNumber = enuExceptionNumber.AU3x8613_Init_Error

            Trace.TraceError("Error : " & exceptiontoThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exceptiontoThrow
        Finally
            ' Clears the reference whether Init succeeds or throws.
            fileInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' effectue les opérations de la phase du InitComplete
    ''' Sont généralement effectuées les opérations suivantes :
    ''' - Positionne l'exercice sur la première erreure
    ''' </summary>
    ''' <remarks>
    ''' Appelée par la plate forme après la init
    ''' </remarks>
    ''' <returns>
    '''    Un objet AU101.ReadyState
    '''    ReadyState=True : Réussite
    '''    ReadyState=False : Echec -> l'exercice ne peut pas dérouler
    ''' </returns>
    ''' <exception cref="WindowsApplicationException">lance une exception en cas de souci.</exception>
    Public Overrides Function InitComplete() As Implementation.AssignedUnit.ReadyState
        ' Scrolls down 3 pages, jumps to bookmark t01, then scrolls up 3 lines so the content
        ' above the bookmark also shows. PreTest only checks t01 after this phase, so a
        ' missing bookmark fails here inside GoTo and is reported with the InitComplete
        ' number.
        Dim commonTool = New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'Place the active cursor in the first base operation.
        Try
            'We need to scroll the view to see the two contents.

            commonTool.PageScroll(3)
            'Selects the first base operation
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=MsWord.WdGoToItem.wdGoToBookmark, Name:="t01")
            'We scroll the document to see the operations and the work for mode ".
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(Up:=3)

            'This instruction makes it possible no longer to see the cropped pictures in the page:
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            'This instruction makes it possible not to display the spelling errors and the grammatical errors.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            ' These settings apply to ActiveDocument, meaning whichever document has focus at
            ' this point, not the Me.document field.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message matches Init's wording. Only the ErrorNumber tells the two phases
            ' apart.
            Dim exceptiontoThrow As New WindowsApplicationException(message:="Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, innerException:=ex)
            exceptiontoThrow.ErrorNumber = enuExceptionNumber.AU3x8613_InitComplete_Error

            Trace.TraceError("Error : " & exceptiontoThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exceptiontoThrow
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' effectue les opérations de la phase du Test
    ''' Sont généralement effectuées les opérations suivantes :
    ''' - Appel des routines par défaut : PreTest
    ''' </summary>
    ''' <remarks>
    ''' Appelée par la plate forme après InitComplete
    ''' </remarks>
    ''' <returns>
    '''    Un objet AssignedUnit.ReadyState
    '''    ReadyState=True : Réussite
    '''    ReadyState=False : Echec -> l'exercice ne peut pas dérouler
    ''' </returns>
    ''' <exception cref="WindowsApplicationException">lance une exception en cas de souci.</exception>
    Public Overrides Function PreTest() As Implementation.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks run in a fixed order. The first non-OK state is returned, and the
            ' checks after it are skipped.
            Dim readyState As Implementation.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Brings the application forward before the checks that use its window.
            My.Component.ApplicationManager.Activate()

            ' We cannot realize the pretest before the InitComplete, because we must get the handle of the window.

            readyState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetDocument gets the document opened in Init and the same working path, so it
            ' can compare the two.
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Test on the bookmarks
            readyState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "t01"})
            ' Both e01 and t01 must exist. t01 is the bookmark InitComplete jumps to.
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exceptiontoThrow As New WindowsApplicationException(message:="Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, innerException:=ex)
            exceptiontoThrow.ErrorNumber = enuExceptionNumber.AU3x8613_PreTest_Error
            Trace.TraceError("Error : " & exceptiontoThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exceptiontoThrow
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the files after the test. A BREAK from the
    ''' common tasks still triggers the closing of files in the working and source folders. Any
    ''' other non-OK state returns with no cleanup at all.
    ''' </summary>
    Public Overrides Function TestComplete() As Implementation.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As Implementation.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources:=Me.Resources)

            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = Implementation.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When this cleanup fails, its own state is returned in place of the BREAK
                    ' state.
                    Dim errorTestComplete As Implementation.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(sPathWorkingfile:=Me.Paths.WorkingFolder(Me.Resources), sPathTemplateFile:=Me.Paths.SourceFolder(Me.Resources), resources:=Me.Resources)
                    If errorTestComplete.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return errorTestComplete
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' 1) This routine restore the user document parameters saved with SaveParamDocument() because the needed in Init assigned unit, 
            ' 2) And deletes lock file jalralor if it is necessary
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' 1) This private routine closes the Jalralor exercise without save in working directory (ex .Doc), removes lock file if it is necessary
            ' 2) Or the exercise if it is open, copies it in ZIP format in working directory
            ' 3) It waits for closing open file ended with the extension or the prefix defined in preference "CloserFile" 
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ' This routine closes all MS-Office files open other than files wtih extension have preference CloserFile
            ' Rappel : It's necessary to do that before the closure of files in Jalralor folders    
            readyState = My.Component.TestComplete.CloseOtherFiles(resources:=Me.Resources)
            ' A non-OK state here returns before the user parameters are restored and before
            ' the files in the working and source folders are closed.
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' This routine restores the user parameters saved if preference ResDisplayAlert or ResTrackChanges
            ' And , it deletes the lock file jalralor if it is necessary
            My.Component.TestComplete.RestoreUserParameters(userParameters:=Me.userParameters)

            ' This private routine closes all MS-Office files open with extensions are defined in preference "CloserFile"
            ' After that, it deletes the lock files jalralor absent of Jalralor Working and Source folders
            ' For that, it save the files paths after Init and after Test in working directory, the file SaveFolder.TXT and SaveFolderPostTest.TXT
            ' We waits and close the file depend of preference OpenByJalralorFILE
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(sPathWorkingfile:=Me.Paths.WorkingFolder(Me.Resources), sPathTemplateFile:=Me.Paths.SourceFolder(Me.Resources), resources:=Me.Resources)
            ' Has to run after RestoreUserParameters and CloseOtherFiles. A failure here skips
            ' FinalTasks.
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' This routine call the Final tasks by default
            readyState = My.Component.TestComplete.FinalTasks(resources:=Me.Resources)
            If readyState.ReadyState <> Implementation.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exceptiontoThrow As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, innerException:=ex)
            exceptiontoThrow.ErrorNumber = enuExceptionNumber.AU3x8613_TestComplete_Error

            Trace.TraceError("Error : " & exceptiontoThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exceptiontoThrow
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step returned OK. The final state comes from the base
        ' implementation.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private Method(s)"
    ' Aucune Méthode détectée																			
#End Region

End Class
