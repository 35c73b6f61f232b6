Imports System.IO
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Exercise step for the word-processing exercise. PreInit saves the user's settings, Init
''' copies and opens the exercise document, InitComplete records its paragraph count, and
''' TestComplete restores the settings and closes the files.
''' </summary>
Class AU3x8303
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled in PreInit and used again in Init and TestComplete. PreInit must have completed
    ''' first, otherwise this is Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set only by Init. If Init failed, it stays Nothing, and the paragraph read in
    ''' InitComplete ends in that phase's wrapped error.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    Private documentManager As New Tools.DocumentManager

#Region " Internal const "
    ''' <summary> Internal Guid declaration </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>Enumerates internal exceptions numbers</summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase tags its wrapped errors with its own number, so the number alone tells
        ''' which phase failed.
        ''' </summary>
        AU3x8303_PreInit_Error = 74521515
        AU3x8303_Init_Error = 74521516
        AU3x8303_InitComplete_Error = 74521517
        AU3x8303_PreTest_Error = 74521518
        AU3x8303_Test_Error = 74521519
        AU3x8303_TestComplete_Error = 74521520
    End Enum
#End Region

    ''' <summary>
    ''' Reinterprets the base paths object as the Word paths type. The cast throws if pioPaths
    ''' holds another paths type.
    ''' </summary>
    Protected Shadows Property Paths() As V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>This function is call during the application start up 
    ''' in this function you must add all you committed initialisations 
    ''' AFTER having browsed registry. Typically, you have at this step 
    ''' to initialize your assigned unit class with parameters came from 
    ''' other measures of application layers (registry, ressources file, ...)</summary>
    ''' <returns>A ReadyState structure which indicates the readyness of
    ''' AssignedUnit</returns>
    ''' <remarks>You can throw a WindowsApplicationException if it's an 
    ''' unrecoverable error. ReadyState structure can indicates the need of
    ''' application stop too.</remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace exactly once, matching this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState
            ' The application is checked before anything is deleted. When it is not Ready,
            ' nothing is emptied and no settings are saved.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' Emptying the working folder here means the Init copy leaves only the fresh
            ' exercise file in it.
            Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            Dim sAppName As String = Resources.ApplicationProcessName

            Dim oAU101 As My.Component.PreInit.AU101
            oAU101 = Nothing
            My.Component.PreInit.CommonTasks(sAppName, Resources, oAU101)

            ' Saved last, so an exception in an earlier step leaves userParameters unchanged.
            ' TestComplete restores these settings.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Already carries its own error number, so it is rethrown unchanged. Any other
            ' exception is wrapped with this phase's number.
            Throw
        Catch Ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de " & _
                    "pré - initialisation de la classe : " & Me.GetType().ToString(), Ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x8303_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit is only reached when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>This function is call during the application start up 
    ''' In this function you must add all your committed initialisations 
    ''' AFTER having changed some registry values and AFTER your particular 
    ''' component is correctly opened and ready to be this unit test. 
    ''' Typically, you have in this step to use your AssignedUnit Used 
    ''' measure to reach the tested component.
    ''' </summary>
    ''' <returns>A ReadyState structure which indicates the readyness of
    ''' AssignedUnit</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim oFileInfos As FileInfos
        Try

            Dim oFolderInfos As New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The same destination name key is used later to open the file, so the document
            ' opened is the copy and not the source.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the Open below, which reads the copied file.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Made the active document before the initial view and document settings are
            ' applied.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch Ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation" & _
                   " de la classe : " & Me.GetType().ToString(), Ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x8303_Init_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx
        Finally
            ' Runs on every path, including rethrows.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>This function is call during the application start up.
    ''' This function is optional.
    ''' In this function you must add all you committed initialisations 
    ''' AFTER Init step AND AFTER your component is totaly opened 
    ''' and ready to be tested.</summary>
    ''' <returns>A ReadyState structure which indicates the readyness of
    ''' AssignedUnit</returns>
    ''' <remarks>
    ''' Be careful with the necessity to put this code in this step. 
    ''' Put it in the Test step may results in losing time.
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Recorded once the document is fully open, as the paragraph count of the
            ' untouched exercise.
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch Ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                    "d'initialisation de la classe : " & Me.GetType().ToString(), Ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x8303_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>This function is call during the application close 
    ''' In this function you must add all you committed tasks AFTER 
    ''' your test is complete. 
    ''' This new version make the choice to restore everything to 
    ''' initial state.
    ''' </summary>
    ''' <returns>A ReadyState structure which indicates the readyness of
    ''' AssignedUnit</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oReadyState As Base.AssignedUnit.ReadyState
            ' A Continue result still requires closing the files in the exercise folders
            ' before returning. Any other result that is not Ready returns at once.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseState As Base.AssignedUnit.ReadyState
                    oCloseState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)

                    If oCloseState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Counterpart of SaveParamDocument in Init. It runs while the working file is
            ' still open.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Counterpart of the save in PreInit. It runs only after the working file and the
            ' other files were closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' Final sweep of the working folder and of the folder emptied in PreInit.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), _
                                                                              Paths(Resources, False), Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


        Catch oAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch Ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete" & _
               " de la classe : " & Me.GetType().ToString(), Ex)
            oEx.ErrorNumber = enuExceptionNumber.AU3x8303_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every step above returned Ready.
        Return MyBase.TestComplete()
    End Function


End Class
