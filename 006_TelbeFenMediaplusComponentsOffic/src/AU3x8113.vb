' Runs one Word exercise through its lifecycle phases, which must be called in order. PreInit
' checks the application, empties a folder, runs common tasks and saves the user's settings. Init
' copies the source file into the working folder and opens that copy. InitComplete records the
' opened document's paragraph count and theme as a baseline, and PreTest checks the document
' against that baseline and other conditions. TestComplete restores the saved settings and closes
' the files. In every phase a WindowsApplicationException is rethrown unchanged, while any other
' exception is wrapped with that phase's error number, logged, and then thrown.
Imports Exceptions = TelbeFen.Common.Exceptions
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AUWord = TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Each phase opens a trace with DebutTrace and calls FinTrace once on every exit path: early
''' return, rethrow, wrapped throw or normal end.
''' </summary>
Friend Class AU3x8113
    Inherits AssignedUnitModel

#Region " Private Members "

    ''' <summary>
    ''' Holds Nothing until PreInit saves the parameters. Init passes them to SaveParamDocument, and
    ''' TestComplete hands them to both restore calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds Nothing until Init opens the working copy. InitComplete reads its paragraphs and theme
    ''' directly, so calling it before Init raises an exception, which is wrapped as
    ''' InitComplete_Error.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Holds the baseline paragraph count set in InitComplete, and is passed whole to
    ''' IsNumberparagraphOK in PreTest.
    ''' </summary>
    Private ReadOnly documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stores the theme values taken at InitComplete, which PreTest compares with the document's
    ''' current theme.
    ''' </summary>
    Private initThemeProperties As Array

#End Region

#Region " Public MemBers "

#Region " AssignedUnitModel MemBers "

#Region " OVERRIDE "

#End Region ' OVERRIDE

#End Region ' AssignedUnitModel

#Region " Guid "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#End Region ' Guid

    ''' <summary>
    ''' Shadows hides the base member, so code in this class reads and writes pioPaths as an
    ''' AUWord.Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As AUWord.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As AUWord.Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region " PreInit "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' If the application check returns anything other than Ok, that state is returned
            ' before any folder is emptied or any setting is saved.
            Dim ir = AUWord.AssignedUnits.My.Component.PreInit.IsValidApplication(Me.Resources)

            If ir.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ir
            End If

            ' Clears the folder given by Paths(Resources, False) before the common tasks run.
            PluginComponent.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            AUWord.AssignedUnits.My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' The settings are saved here, before Init opens a document, so TestComplete can put
            ' them back later.
            Me.userParameters = AUWord.AssignedUnits.My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A bare Throw keeps the original exception and its stack. These exceptions already
            ' carry their own error number.
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit error number, then
            ' logged through Trace before it is thrown.
            Dim ex2 As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8113_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex2
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Only a fully successful PreInit reaches this line, and the base class supplies the final
        ' state.
        Return MyBase.PreInit
    End Function

#End Region ' PreInit

#Region " Init "

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim fi As PluginComponent.FileInfos

        Try
            ' Pairs the source folder with the working folder. The copy relies on the list of file
            ' entries added below.
            Dim fos As New PluginComponent.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Resources)
            }

            ' A single entry is copied, with the source and destination names read from the
            ' resource keys File_SourceName_1 and File_DestinationName_1.
            fi = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            fos.FileInfosList.Add(fi)

            PluginComponent.FileSystem.FileCopy(fos)

            ' Opens the copied file in the working folder, never the source. The path uses the
            ' same File_DestinationName_1 value as the copy, so the two must match for the open to
            ' find the file.
            Me.document = AUWord.AssignedUnits.My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activates the document so the view setup and the following calls act on this
            ' document.
            Me.document.Activate()

            AUWord.AssignedUnits.My.Component.Init.ManageInitialView(Paths)

            ' Passes the parameters saved in PreInit. If PreInit was skipped, the value passed is
            ' Nothing.
            AUWord.AssignedUnits.My.Component.Init.SaveParamDocument(Me.userParameters)

            AUWord.AssignedUnits.My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim ex2 As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8113_Init_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ex2

        Finally
            ' Runs on every path, whether the copy succeeds or fails, and releases the file entry.
            fi = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

#End Region ' Init

#Region " InitComplete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Created before the trace starts. It is then called with DocumentTheme through its
        ' default member to produce the theme values.
        Dim ot = New Tools.OfficeTheme
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Taken right after Init, so PreTest compares the paragraph count with the file as it
            ' was first opened.
            Me.documentManager.ParagraphsCount = document.Paragraphs.Count
            Me.initThemeProperties = ot(document.DocumentTheme)
        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim ex2 As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8113_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex2

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region  ' InitComplete

#Region " PreTest "

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim state As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Each check returns a state. The first state that is not Ok is returned immediately,
            ' so the later checks never run, and their order sets which failure is reported.
            state = AUWord.AssignedUnits.My.Component.PreTest.CommonTasks(Me.Resources, False)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            AUWord.AssignedUnits.My.Component.ApplicationManager.Activate()

            ' Gets the document using the working file path built from the same resource name Init
            ' used to open it.
            state = AUWord.AssignedUnits.My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            state = AUWord.AssignedUnits.My.Component.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            state = AUWord.AssignedUnits.My.Component.PreTest.ViewIncorrect(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' Fails unless the bookmarks "e01" and "s01" are both present in the document.
            state = AUWord.AssignedUnits.My.Component.PreTest.BookmarkExists(Resources, document, {"e01", "s01"})
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' Compares the document's current paragraphs with the count recorded in
            ' documentManager during InitComplete.
            state = AUWord.AssignedUnits.My.Component.PreTest.IsNumberparagraphOK(Resources, document, Me.documentManager)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

            ' Compares the current theme with the values captured in InitComplete. Skipping
            ' InitComplete leaves initThemeProperties as Nothing.
            state = AUWord.AssignedUnits.My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state

            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim ex2 As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8113_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex2

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' The base class decides the result only after every check has returned Ok.
        Return MyBase.PreTest
    End Function

#End Region ' PreTest

#Region " Test "

#End Region

#Region " TestComplete "

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Déclarations
        Dim state As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' A state of None means cleanup is still needed, so the files in the working folders
            ' are closed first. If closing fails, the close state is returned instead of None. Any
            ' other state that is not Ok is returned without this cleanup.
            state = AUWord.AssignedUnits.My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                If state.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = AUWord.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Me.Resources, False), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            ' Cleanup runs in this order: document settings, then working file 1, other files,
            ' user settings, all folder files, and final tasks. A failed state from one of the
            ' checked steps stops the remaining steps.
            AUWord.AssignedUnits.My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            AUWord.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            state = AUWord.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            AUWord.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Makes the same folder-closing call as the None branch above, using the working
            ' folder and Paths(Resources, False).
            state = AUWord.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths(Me.Resources, False), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            state = AUWord.AssignedUnits.My.Component.TestComplete.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim ex2 As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU3x8113_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", ex2.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex2

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base class result is returned only once every checked cleanup step has returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region ' TestComplete

#End Region

    ''' <summary>
    ''' Holds one error number per phase, with consecutive values from 74521307 to 74521312. Each
    ''' phase's general catch sets its own number on the wrapped exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8113_PreInit_Error = 74521307
        AU3x8113_Init_Error = 74521308
        AU3x8113_InitComplete_Error = 74521309
        AU3x8113_PreTest_Error = 74521310
        AU3x8113_Test_Error = 74521311
        AU3x8113_TestComplete_Error = 74521312
    End Enum

End Class
