' Drives one Word exercise through a fixed series of phases: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. The setup phases empty a folder, copy one source document into a working
' folder and open it in Word. They record where the cursor sits at the top of page 4, then put the
' cursor back on page 1 and save. Test scores 100 only when the learner's selection is on page 4
' at that recorded spot. The phases share the opened document, the saved user parameters and the
' recorded position, so each depends on the ones before it having run.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8802
    Inherits AssignedUnitModel

#Region " Guid "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Returns the empty Guid rather than a value specific to this unit.
            Return System.Guid.Empty
        End Get
    End Property
#End Region

#Region " Paths "
    ''' <summary>
    ''' Shadows the base Paths so callers get the inherited pioPaths field cast to Component.Paths.
    ''' The Me.Paths(Me.Resources, False) calls below go through that object's default member with
    ''' these two arguments.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region

#Region " PreInit "
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every phase is bracketed by DebutTrace and FinTrace. Each exit path (early return,
        ' rethrow, wrapped throw, normal end) calls FinTrace itself just before leaving, so the
        ' trace pairs stay matched.
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            Dim RState As Client.Plugin.Base.AssignedUnit.ReadyState
            RState = My.Component.PreInit.IsValidApplication(Resources)

            ' If the application check fails, its state is handed back unchanged and none of the
            ' later steps run, so the folder is not emptied and the user parameters are not saved.
            If RState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return RState
            End If

            Call Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Nothing is passed as the third argument to CommonTasks here.
            Call My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' These saved parameters are stored on the instance because later phases need them.
            ' Init passes them to SaveParamDocument, and TestComplete passes them to
            ' RestoreParamDocument and RestoreUserParameters.
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application's own type are rethrown as they are, so an
            ' error raised deeper down keeps its original number and message.
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the inner exception kept, stamped with this
            ' phase's number from enuExceptionNumber and logged through Trace.TraceError before
            ' being thrown. The other phases repeat this pattern with their own numbers.
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        ' The base PreInit result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim Infos As Client.Plugin.Base.Component.FileInfos

        Try
            ' Builds a copy job from the source folder to the working folder, holding the single
            ' file pair added below.
            Dim InfosToCopy As Client.Plugin.Base.Component.FolderInfos = _
                New Client.Plugin.Base.Component.FolderInfos() _
                With _
                    {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}

            ' The destination name read here under File_DestinationName_1 is the same key later
            ' used to build the working file path, both just below and in PreTest. The opened file
            ' is therefore the copy, not the source.
            Infos = New Client.Plugin.Base.Component.FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1"))
            InfosToCopy.FileInfosList.Add(Infos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(InfosToCopy)

            ' The opened document is kept in the document field for PreTest and is released at the
            ' end of Test.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open( _
                Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            Me.document.Activate()

            Call My.Component.Init.ManageInitialView(Me.Paths)

            ' Runs after the document is opened and activated, and receives the parameters saved
            ' in PreInit.
            Call My.Component.Init.SaveParamDocument(Me.userParameters)

            Call My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw

        Catch ex As Exception
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_Init_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        Finally
            Infos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Try
            Dim [View] As Microsoft.Office.Interop.Word.WdViewType

            ' With no document open, the whole block is skipped. columnPosition and linePosition
            ' then stay Nothing, and CInt(Nothing) is 0, so Test would compare the cursor against
            ' position 0, 0.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' The current view type is saved first so it can be put back after the switch to
                ' outline view below.
                [View] = My.Component.ApplicationManager.Application.ActiveWindow.View.Type

                'On met le curseur sur la page 4
                My.Component.ApplicationManager.Application.Selection.GoTo( _
                What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToPage, _
                Count:=4)

                'Récupération de la position du curseur (Colonne, Ligne)
                columnPosition = My.Component.ApplicationManager.Application.Selection. _
                    Information(Microsoft.Office.Interop.Word.WdInformation.wdHorizontalPositionRelativeToPage)
                ' Both values come back from Information as Object, in points from the page's left
                ' and top edges. They are stored untouched and converted to Integer only when Test
                ' compares them.
                linePosition = My.Component.ApplicationManager.Application.Selection. _
                    Information(Microsoft.Office.Interop.Word.WdInformation.wdVerticalPositionRelativeToPage)

                'On remet le curseur sur la page 1
                My.Component.ApplicationManager.Application.Selection.GoTo( _
                What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToPage, _
                Name:=1)

                'Passage en mode plan
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdOutlineView

                'Passage en pagination initiale
                My.Component.ApplicationManager.Application.ActiveWindow.View.Type = [View]

                ' Saved after the cursor is returned to page 1 and the view is restored, so the
                ' working file on disk holds that state.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Dim rState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Each check below runs only if the previous one returned Ok. The first state that is
            ' not Ok is returned as it is, and the later checks and the base PreTest are skipped.
            rState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            ' Word is activated before the document lookup, which receives the working file path
            ' built from the same key as in Init.
            My.Component.ApplicationManager.Activate()

            rState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, _
                Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            rState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            rState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            ' Requires a bookmark named e01 in the document.
            rState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        ' A fresh Result is created before any check, so the caller gets a Result even on the
        ' early returns. An exception, though, leaves result holding this empty object.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Three checks run in order, and the first failure sets Score 0 and the message under
            ' its resource key. Every scoring outcome, pass or fail, still returns an Ok ready
            ' state. Only an exception signals that the test itself could not run.
            If CInt(My.Component.ApplicationManager.Application.Selection.Information _
                    (Microsoft.Office.Interop.Word.WdInformation.wdNumberOfPagesInDocument)) < 4 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si nous ne sommes pas sur la 4e page
            If CInt(My.Component.ApplicationManager.Application.Selection.Information _
                    (Microsoft.Office.Interop.Word.WdInformation.wdActiveEndPageNumber)) <> 4 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si le curseur n'est pas positionné
            If CInt(My.Component.ApplicationManager.Application.Selection.Information _
                    (Microsoft.Office.Interop.Word.WdInformation.wdHorizontalPositionRelativeToPage)) <> CInt(columnPosition) Or _
                CInt(My.Component.ApplicationManager.Application.Selection.Information _
                    (Microsoft.Office.Interop.Word.WdInformation.wdVerticalPositionRelativeToPage)) <> CInt(linePosition) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name, "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the document has at least 4 pages and the selection ends on page 4
            ' at the recorded horizontal and vertical position.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_Test_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        Finally
            ' Runs on every exit from the Try, including the early Return statements, so after
            ' Test the document field is always Nothing.
            Me.document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)

        Try
            Dim rState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' When CommonTasks returns anything but Ok, that state is returned and none of the
            ' restore or close steps below run.
            rState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For the None state only, the files in the working folder and the Paths folder
                ' are closed first. A failure there is returned instead of the None state, and
                ' otherwise the None state itself is returned.
                If rState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                        Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            ' The cleanup order matters. Document parameters are restored before the working file
            ' is closed, and user parameters are restored after the other files are closed. The
            ' folder close and FinalTasks come last, and any step returning a state that is not Ok
            ' stops the sequence there.
            Call My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' 1 is passed to CloseWorkingFile as it stands, and its return value is ignored,
            ' unlike the later close steps.
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            rState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            Call My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            rState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

            rState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If rState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
                Return rState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw
        Catch ex As Exception
            Dim except As Common.Exceptions.WindowsApplicationException

            except = New Common.Exceptions.WindowsApplicationException( _
                String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            except.ErrorNumber = CInt(enuExceptionNumber.AU3x8802_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", except.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw except
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Membres privés"
    ''' <summary>
    ''' One error number per phase, taking the consecutive values 74522014 to 74522019. The catch
    ''' blocks store it in ErrorNumber so the failing phase can be identified.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8802_PreInit_Error = 74522014
        AU3x8802_Init_Error = 74522015
        AU3x8802_InitComplete_Error = 74522016
        AU3x8802_PreTest_Error = 74522017
        AU3x8802_Test_Error = 74522018
        AU3x8802_TestComplete_Error = 74522019
    End Enum

    ''' <summary>
    ''' Set by Init, used by PreTest's document checks, and cleared in Test's Finally block.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Filled by PreInit and read by Init and TestComplete. If PreInit stops early, it stays unset
    ''' for those later calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#Region " Position du curseur Word "
    ''' <summary>
    ''' Written in InitComplete and compared in Test. It is held as Object because
    ''' Selection.Information returns Object, and converted with CInt only at comparison time.
    ''' </summary>
    Private columnPosition As Object = Nothing

    Private linePosition As Object = Nothing
#End Region
#End Region
End Class
