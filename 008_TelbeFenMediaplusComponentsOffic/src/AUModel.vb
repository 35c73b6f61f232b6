' Runs one Access-based assigned unit through its lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. The base class chooses between the Office application window and
' an HTML container from Type. The concrete class first saves settings and empties the working
' folder. It then copies a source database into that folder, opens it and opens a table for
' editing. Before testing it checks that the database is still open, and afterwards restores the
' saved settings and closes files. The userParameters field carries settings from PreInit to
' TestComplete, and Paths supplies the working folder and file paths to every phase.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Classe de base
''' </summary>
''' <remarks></remarks>
Friend MustInherit Class AssignedUnitModel
    Inherits V1.AssignedUnit.Manager

    ''' <summary>
    ''' Each concrete unit must supply its own identifier through this read-only override.
    ''' </summary>
    Public MustOverride Overrides ReadOnly Property Guid() As Guid

    ''' <summary>
    '''  Show application
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ShowApplication()
        ' Only Interactive shows the Office application itself; any other Type value, such as
        ' Html, shows the HTML container instead.
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.ShowApplication()
        Else
            My.Component.ApplicationManager.ShowHtmlContainer()
        End If
    End Sub

    Public Overrides Sub HideApplication()
        ' Mirrors ShowApplication, so a unit shows and hides the same kind of window.
        If Type = enuAuType.Interactive Then
            My.Component.ApplicationManager.HideApplication()
        Else
            My.Component.ApplicationManager.HideHtmlContainer()
        End If
    End Sub

    ''' <summary>
    ''' Enumération des types
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enuAuType
        Interactive = 1
        Html = 2
    End Enum

    ''' <summary>
    ''' The base returns Interactive; a subclass overrides this to switch both ShowApplication and
    ''' HideApplication to the HTML container, and _AUModel does not override it.
    ''' </summary>
    Public Overridable ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Interactive
        End Get
    End Property

End Class

''' <summary>
''' Classe principales des tâches 
''' </summary>
''' <remarks></remarks>
Friend Class _AUModel
    Inherits AssignedUnitModel

    ' Creating Instances
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used in PreInit to empty the working folder before Init copies the database into it.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ' Get or set paths
    Protected Property Paths() As Component.Paths
        Get
            ' Reads the base field pioPaths as Component.Paths; DirectCast throws if the field
            ' holds another type, and a Nothing field comes back as Nothing.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Overrides PreInit Run time checks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            'Init AU Global Instance
            Dim myNewState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned at once, skipping the later checks, the folder cleanup
            ' and the base PreInit.
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myNewState
            End If

            'Init Application Manager Instance
            myNewState = My.Component.PreInit.IsValidApplication()
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myNewState
            End If

            ' Clearing the working folder first keeps files from an earlier run out of the folder
            ' Init copies into.
            common.emptyTheFolder(Paths.WorkingFolder)
            ' The registry values and user parameters saved into userParameters here are the ones
            ' TestComplete later passes to RestoreParamDatabase and RestoreParamUser.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' This catch sits before the general one, so an exception already of this type is
            ' rethrown unchanged instead of being wrapped a second time.
            Throw ' We transfert the exception to the next trap
        Catch ex As Exception
            ' Any other exception is wrapped with the class name, logged, and rethrown as a
            ' WindowsApplicationException, so callers see one exception type.
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit decides the final state only when every check above returned Ok.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Overrides Init
    ''' Copy the file from the source folder to the destination one
    ''' Open the database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfos As PluginComponent.FileInfos
        Dim folderInfos As PluginComponent.FolderInfos

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            folderInfos = New PluginComponent.FolderInfos()
            ' The copy goes from the source path to the working folder that PreInit emptied.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' Both file names come from the unit's resources; the destination key
            ' File_DestinationName_1 is also the key used with Paths.Item to reach the copied
            ' file.
            fileInfos = New PluginComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            PluginComponent.FileSystem.FileCopy(folderInfos, False)
            ' Opens the copied file, not the source, in non-exclusive mode with an empty password;
            ' PreTest and TestComplete rely on this same file being the open database.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw myNewEx
        Finally
            ' The Finally block clears the locals on every path, including after an exception,
            ' when they may still be Nothing.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Init complete
    ''' Open the table
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The table named by the Var_Table resource opens in normal view with edit mode, so
            ' the user can change records during the unit.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Overrides PreTest run time checks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim myNewState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myNewState
            End If

            ' The application is activated before the database check, so the check runs against
            ' the active Access instance.
            My.Component.ApplicationManager.Activate()

            ' Confirms that the database opened in Init is still open; any other state is returned
            ' without calling the base PreTest.
            myNewState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myNewState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        ' Because result is ByRef, the caller always receives this new object, whatever it passed
        ' in.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

#If Not DEBUG Then
        ' In DEBUG builds this Try is compiled out, so an exception escapes unwrapped and without
        ' the closing trace.
        Try
#End If

            'Pour le moment cette validation est ok
            result.Score = 100
            ' The score is set to 100 without inspecting the database, so every run that reaches
            ' here passes.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

#If Not DEBUG Then
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myNewEx
        End Try
#End If
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok directly instead of calling the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restore parameters
    ''' Close file
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim myNewState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' None: Access is gone, the files of the working folder are still closed.
                If myNewState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' When the file close fails, its state is returned in place of None.
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Otherwise the original state from CommonTasks is returned, for example None
                ' after the working folder's files closed successfully.
                Return myNewState
            End If

            ' Database parameters are restored while the working file is still open; the file is
            ' closed only afterwards.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Other files are closed before user parameters are restored; a non-Ok state here
            ' stops the sequence and leaves the user parameters unrestored.
            myNewState = My.Component.TestComplete.CloseOtherFiles()
            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myNewState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Closing every file in the working folder comes last, so finalTasks can work on a
            ' folder with no open files.
            myNewState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If myNewState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myNewState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim myNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            Trace.TraceError("Error : " + myNewEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw myNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
