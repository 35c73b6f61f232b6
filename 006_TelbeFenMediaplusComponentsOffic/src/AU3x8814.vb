' Runs one assessment step in Word through the plugin lifecycle that the base class drives in
' order: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit validates the
' application, empties a folder and saves the user's Word parameters. Init copies a source file
' into the working folder, opens the copy and records document settings. PreTest checks that the
' working document is open, active, in an acceptable view and holds five named bookmarks. Test
' scores whether exactly one table of contents exists, and TestComplete restores the saved
' parameters and closes the files. The userParameters and document fields carry state from the
' earlier phases to the later ones.
#Region " Imports "
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
#End Region

Friend Class AU3x8814
    Inherits AssignedUnitModel

#Region " Champs "

    ''' <summary>
    ''' Gives each lifecycle phase its own error number, so a wrapped exception shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8814_PreInit_Error = 74522104
        AU3x8814_Init_Error = 74522105
        AU3x8814_InitComplete_Error = 74522106
        AU3x8814_PreTest_Error = 74522107
        AU3x8814_Test_Error = 74522108
        AU3x8814_TestComplete_Error = 74522109
    End Enum

    ''' <summary>
    ''' Set by PreInit, then read by Init and TestComplete; those phases depend on PreInit having
    ''' run first.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, passed to the PreTest checks and read by Test; Test clears it on every exit
    ''' path.
    ''' </summary>
    Private document As Document = Nothing

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Word-specific type, stored in pioPaths; calls such as
    ''' Paths(resources) and WorkingFolder(resources) resolve folders from the step's resources.
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Methodes "

#Region " Accesseurs "

#End Region

#Region " Fonction "

#End Region

#Region " Interfaces "

    ''' <summary>
    ''' Each phase follows the same pattern: a WindowsApplicationException is rethrown unchanged,
    ''' and any other exception is wrapped with this phase's number and logged. FinTrace runs on
    ''' every exit so that it always pairs with DebutTrace.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'Contrôles préalable
            Dim iretReadyState As AssignedUnit.ReadyState
            iretReadyState = My.Component.PreInit.IsValidApplication(resources)
            ' A non-Ok state from the application check is returned as is, and the folder, common
            ' tasks and parameter saving below are skipped.
            If iretReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iretReadyState
            End If
            ' The folder is emptied before the common tasks run, so files left by an earlier run
            ' do not remain.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(resources))
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)
            ' Later phases depend on this saved state, both to record document parameters and to
            ' restore the user's settings at the end.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(resources)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_PreInit_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw iex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when all the steps above succeed without throwing.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim iFileInfos As FileInfos
        Try
            ' copie des fichiers
            Dim iFolderInfos As New FolderInfos

            ' Copies File_SourceName_1 from the source path into the working folder under the name
            ' File_DestinationName_1, so the user only ever edits the copy.
            iFolderInfos.SourceFolder = Paths.SourceFilePath
            iFolderInfos.DestinationFolder = Paths.WorkingFolder(resources)

            iFileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            iFolderInfos.FileInfosList.Add(iFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(iFolderInfos)

            ' Opens the copy, not the source, by building its path from the same destination name
            ' used in the copy.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))
            ' InitComplete saves ActiveDocument rather than the field, so this activation is what
            ' makes that save hit the working file.
            Me.document.Activate()
            My.Component.Init.ManageInitialView(Me.Paths)
            ' Relies on userParameters having been filled by PreInit.
            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(resources, Me.Paths)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_Init_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw iex
        Finally
            ' Runs on success and on failure and only releases the local reference; the copy is
            ' not undone.
            iFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Saves whichever document is active, which after Init is expected to be the working
            ' copy.
            My.Component.ApplicationManager.Application.ActiveDocument.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_InitComplete_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw iex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim iRet As AssignedUnit.ReadyState
            ' The checks run in order, and the first non-Ok state is returned at once. For
            ' example, if the document is not active, the view and bookmark checks never run.
            iRet = My.Component.PreTest.CommonTasks(resources, False)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iRet
            End If
            My.Component.ApplicationManager.Activate()

            ' Receives the field together with the expected working file path, so the open
            ' document can be checked against the copy made in Init.
            iRet = My.Component.PreTest.GetDocument(resources, Me.document, Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iRet
            End If

            iRet = My.Component.PreTest.IsDocumentActive(resources, Me.document)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iRet
            End If

            ' Contrôle la viewType
            iRet = My.Component.PreTest.ViewIncorrect(resources)

            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iRet
            End If

            ' All five bookmarks must exist before Test runs, which guards against a document
            ' whose structure was altered.
            iRet = My.Component.PreTest.BookmarkExists(resources, document, New String() {"s01", "s02", "s03", "s04", "s05"})

            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return iRet
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_PreTest_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw iex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The score is carried in result, while the returned state is Ok on every non-exception path,
    ''' so a wrong answer is not a failing state. Cases: 0 tables of contents gives 0 with
    ''' Html_Response_SRF, 2 or more gives 0 with Html_Response_A, and exactly 1 gives 100 with
    ''' HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Replaced at the start, so whatever the caller passed in is overwritten even if an
        ' exception follows.
        result = New Result()


        Try
            ' Un seul Tdm doit être inséré
            If document.TablesOfContents.Count = 0 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf document.TablesOfContents.Count <> 1 Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = resources.HtmlWellDone

            ' Leaving the Try through GoTo still runs the Finally block before the trace at Fin.
            GoTo Fin
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_Test_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw iex
        Finally
            ' Clears the field after every outcome, including the early returns and exceptions, so
            ' the document reference does not outlive Test.
            Me.document = Nothing
        End Try
Fin:
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim iRet As AssignedUnit.ReadyState
            ' On lance les traitements communs
            iRet = My.Component.TestComplete.CommonTasks(resources)
            ' When common tasks fail, the files in both folders are closed first, except when the
            ' state asks to wait for a manual action, which leaves them open. A failure from that
            ' close takes precedence over the original state.
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim _iret As AssignedUnit.ReadyState
                    _iret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths(resources), resources)
                    If _iret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return _iret
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iRet
            End If
            ''fermeture des fichiers sans enregistrer
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(resources)

            ' A failure here stops the sequence, so the user parameters are not restored and the
            ' folders are not closed.
            iRet = My.Component.TestComplete.CloseOtherFiles(resources)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iRet
            End If

            ' Restores the settings saved by PreInit before every file in the working folder and
            ' in the Paths(resources) folder is closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            iRet = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths(resources), resources)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iRet
            End If

            ' Any non-Ok state from the final tasks is returned in place of the base result.
            iRet = My.Component.TestComplete.FinalTasks(resources)
            If iRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return iRet
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim iex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            iex.ErrorNumber = enuExceptionNumber.AU3x8814_TestComplete_Error
            Trace.TraceError("Error : " & iex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw iex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
