Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Core

''' <summary>
''' Grading unit that copies the learner's exercise file into the working folder, opens it in
''' PowerPoint and scores 100 only if the presentation is marked final. Phases run in the order
''' PreInit, Init, InitComplete, PreTest, Test, TestComplete. Each one stops the sequence by
''' returning a state other than 1.
''' </summary>
Friend Class AU2x6610
    Inherits AssignedUnitModel

#Region "Private Enumueration "

    ''' <summary>
    ''' Codes d'erreur utilisés par l'assigned Unit
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>PreInit doesn't work</summary>
        AU2x6610_PreInit_Error = 22493116
        ''' <summary>Init doesn't work</summary>
        AU2x6610_Init_Error = 22493117
        ''' <summary>InitComplete doesn't work</summary>
        AU2x6610_InitComplete_Error = 22493118
        ''' <summary>PreTest doesn't work</summary>
        AU2x6610_PreTest_Error = 22493119
        ''' <summary>Test doesn't work</summary>
        AU2x6610_Test_Error = 22493120
        ''' <summary>TestComplete doesn't work</summary>
        AU2x6610_TestComplete_Error = 22493121
    End Enum

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' Application settings saved in PreInit and restored in TestComplete.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set in Init, checked in PreTest, read in Test and cleared in TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Public Functions"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths. DirectCast throws InvalidCastException
    ''' if the field holds another type, and Nothing passes through.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#End Region

#Region "Overrides Methods"

    ''' <summary>
    ''' This function is do after the AU is load but before the Init.
    ''' </summary>
    ''' <returns>The ReadyState.ReadyStateOk if the fonction is okay.</returns>
    ''' <remarks></remarks>
    '''   <code>
    ''' If App is Installed
    '''  Copy Tool files
    '''  Set PinPoint
    ''' End If
    '''   </code>
    ''' <exception cref="WindowsApplicationException">PreInit is imposible.</exception>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim readystate As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' A ReadyState of 1 means ok. Any other value is returned as is and skips every later
            ' step of the phase, including the settings save.
            If (readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

            readystate = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName,
                                            Me.Resources,
                                            Me.Paths,
                                            Nothing)
            ' This is the only place userParameters is set. If an earlier check returns before
            ' this line, it stays Nothing and is passed that way to Init and TestComplete.
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            readystate = My.Component.PreInit.FinalTasks(Me.Resources)
            If (readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_PreInit_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class decides the final state. Every exit path calls FinTrace once
        ' to match DebutTrace.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' This function will be call after PreInit.
    ''' If a readystate indicated will not bbe ok.
    ''' </summary>
    ''' <returns>the ReadyState.ReadyStateOK if the function was execute with success.</returns>
    ''' <remarks>The AssignedUTest will stop to be execute if a function return a not 1 readyState</remarks>
    '''   <code>
    ''' Copy Files
    '''   </code>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileSrc As Base.Component.FileInfos
        Dim FolderInfosSrc As Base.Component.FolderInfos
        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If

            FolderInfosSrc = New Base.Component.FolderInfos
            FolderInfosSrc.SourceFolder = Me.Paths.SourceFilePath
            FolderInfosSrc.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' The destination name must stay the same as the one passed to Open below and to
            ' PreTest.GetPresentation. Otherwise the copied file is not the one graded.
            FileSrc = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosSrc.FileInfosList.Add(FileSrc)

            ' On copy les fichiers sources dans le répertoire d’exécution en espérant tomber sur le répertoire workingfolder
            Base.Component.FileSystem.FileCopy(FolderInfosSrc, False)

            My.Component.ApplicationManager.Application.Activate()

            ' ouvrir le fichier présentation correspondant a l’exercice
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' ActiveWindow is touched only when Open returned a presentation.
            If (Me.presentation IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources,
                    Me.Paths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception
            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_Init_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myex
        Finally
            FolderInfosSrc = Nothing
            FileSrc = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' This function if execute ever.
    ''' The function InitComplete don't permit to change readyState.
    ''' </summary>
    ''' <returns>ReadyState.ReadyStateOK</returns>
    ''' <remarks></remarks>
    '''   <code>
    ''' Set parameters PowerPoint
    ''' Save the Presentation 
    '''   </code>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Saves the active presentation through the ribbon command, so the file on disk keeps
            ' whatever InitComplete.CommonTasks applied to it.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim readyState As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources,
                                                        Me.Paths)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_InitComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' This function is execute befor the Test.
    ''' Therefore this function is not execute in mode TestComplete
    ''' </summary>
    ''' <returns>ReadyState.ReadyStateOK if every thing was good and the AU can be teste.</returns>
    ''' <remarks></remarks>
    '''   <code>
    ''' Get the presentation.
    ''' Test the state of the presentation.
    '''   </code>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check stops at the first state other than 1. Test relies on this chain having
            ' accepted Me.presentation.
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate(False)

            readyState = My.Component.PreTest.GetPresentation(Me.Resources,
                   Me.Paths,
                   Me.presentation,
                   Me.Resources.GetStringValue("File_DestinationName_1"))
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsPresentationActive(Me.Resources,
                                                               presentation)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.TagOk(Me.Resources,
                                     Me.presentation)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_PreTest_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' This function is use to test the result of the user work.
    ''' </summary>
    ''' <returns> ReadyState.ReadyStateOK</returns>
    ''' <remarks>Instantiate the result object from Me.Resources.</remarks>
    ''' <param name="result">object get from Resources</param>
    '''   <code>
    ''' From the presentation object test if the file is final
    '''   </code>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New AssignedUnit.Result()
        Try
            ' A missing presentation makes this line throw, and the error is reported as
            ' AU2x6610_Test_Error instead of a score. Otherwise the outcome is only 0 or 100, and
            ' both cases return ReadyState 1 because the test itself ran; the score, not the
            ' state, carries the result.
            If (Not Me.presentation.Final) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_Test_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myex
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' This function is execute after the Test.
    ''' Therefore this function is execute in mode TestComplete
    ''' </summary>
    ''' <returns>
    ''' ReadyState.ReadyStateOK if every thing is done corectly. 
    ''' Others ReadyState if they are some information to transfert.
    ''' </returns>
    ''' <remarks></remarks>
    '''   <code>
    ''' Close the application open by the stagaire and next reopen his file
    ''' Close the working file
    ''' Close the other files open by the stagaire
    '''   </code>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' On a state other than 1 the presentation settings are not restored and the working
            ' file is not closed. When the state is 0, every file in the working and template
            ' folders is closed first. If that close fails, the application settings are
            ' restored and its state is returned.
            Dim readystate As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If (readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim readyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState2
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            ' Presentation settings are restored before the working file is closed, while the
            ' presentation is still open.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
            readystate = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' The state from CloseOtherFiles is returned whether or not it is 1.
            Return readystate

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim myex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU2x6610_TestComplete_Error
            Trace.TraceError("Error : " & myex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myex
        Finally
            ' Runs on every exit, including early returns and exceptions. Any later phase in this
            ' instance therefore sees no presentation.
            Me.presentation = Nothing
        End Try

    End Function

#End Region


End Class
