' Runs one assigned unit of a Word test through its lifecycle phases, which the caller must invoke
' in order: PreInit, Init, InitComplete, PreTest and TestComplete. PreInit validates the
' application, empties the working folder and saves the user's settings. Init copies a source file
' into the working folder, opens the copy in Word and applies the saved settings. InitComplete
' stores the document's paragraph count, and PreTest runs a chain of checks on the open document,
' returning the first non-Ok state it meets. TestComplete restores settings and closes files, and
' every phase rethrows WindowsApplicationException unchanged while wrapping other exceptions with
' a phase-specific error number.
Option Explicit On
Option Strict On

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

''' <summary>
''' Each override returns the base AssignedUnitModel state only after all of its own steps succeed.
''' </summary>
Friend Class AU3x8202
    Inherits AssignedUnitModel

#Region "ENUMERATIONS"
    ''' <summary>
    ''' The error number set on the wrapped exception identifies the phase that failed; members
    ''' after the first take consecutive values, so Init_Error is 74521367 and TestComplete_Error is
    ''' 74521371.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8202_PreInit_Error = 74521366
        AU3x8202_Init_Error
        AU3x8202_InitComplete_Error
        AU3x8202_PreTest_Error
        AU3x8202_Test_Error
        AU3x8202_TestComplete_Error
    End Enum

#End Region

#Region "ATTRIBUTES"
    ''' <summary>
    ''' Captured in PreInit, written into the document in Init and restored in TestComplete; it
    ''' stays Nothing if PreInit returned early.
    ''' </summary>
    Dim savedUserParameters As UserParameters
    ''' <summary>
    ''' Its ParagraphsCount is filled in InitComplete and handed to the paragraph check in PreTest,
    ''' so InitComplete must run first.
    ''' </summary>
    Dim docManager As New DocumentManager
    ''' <summary>
    ''' Nothing until Init opens the working copy; InitComplete reads it directly, so calling that
    ''' phase first fails and the failure is wrapped as InitComplete_Error.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "PUBLIC/INTERNAL PROPERTIES"
    ' Identifiant unique de l'UT
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base pioPaths field as the Word-specific Paths type; CType throws
    ''' InvalidCastException if the stored object is of another type.
    ''' </summary>
    Protected Overloads Property Paths() As V2016.Word.Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PUBLIC/INTERNAL METHODS (STANDARDS TO ALL AU)"
    '-------------------------------------------------------------------------------
    ' PreInit (IAssignedUnit)
    '   Tâches de pré-initialisation (création environnement, chargement 
    '   configuration...)
    '-------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace before leaving, so each DebutTrace gets a matching
        ' end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' A non-Ok result from the application check is returned as is, before any folder is
            ' touched.
            Dim valReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return valReadyState
            End If

            ' Clears the folder chosen by the False flag; TestComplete later passes this same
            ' folder, together with the default one, to CloseAllFilesInJalralorFolders.
            FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources, False))

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Saved only after the common tasks complete.
            Me.savedUserParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & [GetType]().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8202_PreInit_Error

            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded.
        Return MyBase.PreInit
    End Function

    '-------------------------------------------------------------------------------
    ' Init : (MustOverride)
    '   Tâches d'initialisation
    '-------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Describes a single copy from the source folder to the working folder, with both file
            ' names read from resources.
            Dim foldersInfos As New FolderInfos With {
                                    .SourceFolder = Paths.SourceFilePath,
                                    .DestinationFolder = Paths.WorkingFolder(Me.Resources)
                                    }
            Dim fileInfo As New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(fileInfo)
            FileSystem.FileCopy(foldersInfos)

            ' Opens the copy by its destination name, so the source file itself is never opened.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()

            ' The view is set up before the saved parameters are applied to the document.
            My.Component.Init.ManageInitialView(Me.Paths)

            My.Component.Init.SaveParamDocument(Me.savedUserParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType]().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8202_Init_Error

            Trace.TraceError("Error : " & exp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    '-------------------------------------------------------------------------------
    ' InitComplete (IAssignedUnit)
    '   Tâches de finition des initialisations (stockage des éléments de 
    '   configuration...)
    '-------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Records the paragraph count of the freshly opened document, which PreTest later
            ' checks through docManager.
            docManager.ParagraphsCount = document.Paragraphs.Count
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8202_InitComplete_Error

            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    '-------------------------------------------------------------------------------
    ' PreTest (IAssignedUnit)
    '   Tâches de pré-test (activation application...)
    '-------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' The checks run in sequence, and the first one that is not Ok ends the phase with
            ' that state, so later checks do not run.
            Dim valReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If

            ' Word is activated before any of the document checks run.
            My.Component.ApplicationManager.Activate()

            valReadyState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If

            valReadyState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If

            valReadyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If

            ' All three named bookmarks are checked in the working document.
            valReadyState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01", "s02"})
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If

            ' Checks the document's paragraphs using docManager, which holds the count recorded in
            ' InitComplete.
            valReadyState = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.document, Me.docManager)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valReadyState
            End If



        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8202_PreTest_Error

            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exp
        End Try

        ' Reached only if all six checks returned Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    '-------------------------------------------------------------------------------
    ' TestComplete (IAssignedUnit)
    '   Tâches de finition des tests (fermeture application, restauration...)
    '-------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When the common tasks do not return Ok, the cleanup below is skipped and that state
            ' is returned, except that a None state first triggers closing files in both working
            ' folders.
            Dim valReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If valReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' A failure while closing replaces the None state; if closing succeeds, None
                    ' is still returned.
                    Dim valRS As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)
                    If valRS.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return valRS
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valReadyState
            End If

            ' The document parameters are restored before the working file is closed.
            My.Component.TestComplete.RestoreParamDocument(Me.savedUserParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Closing other files can stop the phase, and in that case the user parameters below
            ' are not restored.
            valReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valReadyState
            End If

            ' Runs after the extra files are closed.
            My.Component.TestComplete.RestoreUserParameters(Me.savedUserParameters)

            ' The same pair of folders as in the None branch above, the default one and the one
            ' emptied in PreInit.
            valReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.WorkingFolder(Me.Resources, False), Me.Resources)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valReadyState
            End If

            ' The final tasks run only after every earlier cleanup step returned Ok.
            valReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If valReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8202_TestComplete_Error

            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exp
        End Try

        ' Reached only when all cleanup steps returned Ok; the base implementation then provides
        ' the returned state.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "PRIVATE METHODS (SPECIFIC TO THIS AU)"

#End Region
End Class
