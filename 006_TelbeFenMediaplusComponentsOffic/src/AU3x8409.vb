' Drives one Word-based unit through its lifecycle phases (PreInit, Init, InitComplete, PreTest
' and TestComplete) by overriding AssignedUnitModel and handing each step to My.Component helpers.
' Each phase traces its entry and exit. It returns a helper's ReadyState as soon as that state
' isn't Ok, and otherwise ends with the base class result. PreInit stores user parameters in a
' field that Init and TestComplete later read, so PreInit has to run first. Init copies the source
' file into the working folder and opens it in Word, while TestComplete closes files and restores
' the saved parameters. Any other exception is wrapped in a WindowsApplicationException tagged
' with the phase's number, and a WindowsApplicationException is rethrown unchanged.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports Microsoft.Office.Interop
Imports Mlp = TelbeFen.Mediaplus.Components.Office.V2016.Word

Friend Class AU3x8409
    Inherits AssignedUnitModel

#Region "Déclarations de fonctions et d'Enumération"

    ''' <summary>
    ''' Each catch block tags the wrapping exception with its own phase's number, so a caller can
    ''' tell from ErrorNumber which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8409_PreInit_Error = 74521651
        AU3x8409_Init_Error = 74521652
        AU3x8409_InitComplete_Error = 74521653
        AU3x8409_PreTest_Error = 74521654
        AU3x8409_Test_Error = 74521655
        AU3x8409_TestComplete_Error = 74521656
    End Enum

#End Region

    ''' <summary>
    ''' Filled near the end of PreInit by SaveUserParameters, then read by Init and TestComplete. It
    ''' stays Nothing if PreInit returned or threw before reaching that step.
    ''' </summary>
    Private userParameters As Mlp.AssignedUnits.Tools.UserParameters

    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field through the Word-specific Paths type.
    ''' Overloads hides any base property with the same signature, so only code typed as AU3x8409
    ''' sees this version.
    ''' </summary>
    Protected Overloads Property Paths As Mlp.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Mlp.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing and is set only when Init reaches the Open call on the working copy.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "propriétés"

#End Region

#Region "Initialize"

    ''' <summary>
    ''' Checks the application, passes the working folder to EmptyTheFolder, runs the common tasks
    ''' and then saves the user parameters. A non-Ok state from either check is returned as is and
    ''' skips every later step, including the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim retVal As AssignedUnit.ReadyState

            retVal = My.Component.PreInit.IsValidApplication(Me.Resources)
            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retVal
            End If

            ' This runs before Init copies into the same working folder, so whatever it leaves
            ' there is what the copy lands in.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Me.Resources))

            retVal = My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)
            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retVal
            End If

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8409_PreInit_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        ' Reached only when both checks returned Ok and nothing threw, so the base result becomes
        ' the phase result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos() With { _
                                                    .SourceFolder = Paths.SourceFilePath, _
                                                    .DestinationFolder = Paths.WorkingFolder(Me.Resources) _
                                                     }
            ' The destination name is read again at the Open call below. For example, if
            ' File_DestinationName_1 is unit.docx, the copy is written into the working folder
            ' under that name and WorkingFile builds the path to open from the same value.
            Dim fileInfos As New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' The second copy has no file list and targets the source folder. TestComplete later
            ' passes this folder, together with the working folder, to
            ' CloseAllFilesInJalralorFolders.
            Client.Plugin.Base.Component.FileSystem.FileCopy(New Client.Plugin.Base.Component.FolderInfos() With { _
                                                                .SourceFolder = Paths.SourceFilePath, _
                                                                .DestinationFolder = Paths.SourceFolder(Me.Resources) _
                                                                })

            ' Open must follow FileCopy because it reads the copied file. Activate then makes that
            ' document the active one before the view and parameter steps run.
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)

            ' Passes the value saved by PreInit, which is Nothing if PreInit stopped early.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8409_Init_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Has no work of its own besides tracing, so it returns the base InitComplete result unless an
    ''' exception occurs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8409_InitComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Runs the common pre-test tasks with False as the second argument and brings the application
    ''' forward only when they return Ok.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim retVal As AssignedUnit.ReadyState

            retVal = My.Component.PreTest.CommonTasks(Me.Resources, False)

            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retVal
            End If

            My.Component.ApplicationManager.Activate()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8409_PreTest_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: restore the document parameters, close the working file,
    ''' close the other files, restore the user parameters, close files in both folders and run the
    ''' final tasks. Each checked step that returns a non-Ok state ends the phase at once and skips
    ''' the rest.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim retVal As AssignedUnit.ReadyState


            retVal = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from CommonTasks still triggers closing files in the working and
                ' source folders. If that fails, its state is returned instead; otherwise the
                ' original None is returned. Any other non-Ok state skips this block and is
                ' returned directly.
                If retVal.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim retValCloseFilesInJalralorFolder As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Me.Resources), Resources)
                    If retValCloseFilesInJalralorFolder.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retValCloseFilesInJalralorFolder
                    End If
                End If


                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retVal

            End If

            ' This runs before CloseWorkingFile, mirroring Init, where SaveParamDocument ran after
            ' the document was opened.
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources)

            retVal = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retVal
            End If

            ' Uses the same userParameters instance that PreInit filled, so both restore calls
            ' depend on PreInit having completed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            retVal = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retVal
            End If

            retVal = My.Component.TestComplete.FinalTasks(Me.Resources)
            If retVal.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retVal
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU3x8409_TestComplete_Error
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        ' Reached only when every checked step returned Ok, and the base TestComplete result is
        ' returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
