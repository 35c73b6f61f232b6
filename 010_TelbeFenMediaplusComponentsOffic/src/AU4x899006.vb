' Runs one HTML-based assigned unit through the lifecycle phases of AssignedUnitModel. PreInit
' checks that the MES page exists under the animated-units base URI and sets up the HTML
' container. Init copies and extracts the source archive into the working folder and loads that
' page. Test reads variables from the page's "flash" element to set a score and a feedback
' message, and TestComplete closes the explorer window, empties the working folder and closes the
' container. Each phase brackets its work with DebutTrace/FinTrace and rethrows
' WindowsApplicationException as is, while wrapping any other exception with its own number from
' enuExceptionNumber.
Imports System.IO
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU4x899006
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Error numbers set on wrapped exceptions, one per lifecycle phase, so a logged error shows
  ''' which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber
    'AU4x899006 PreInit
    AU4x899006_PreInit_Error = 64510852
    'AU4x899006 Init
    AU4x899006_Init_Error = 64510853
    'AU4x899006 InitComplete
    AU4x899006_InitComplete_Error = 64510854
    'AU4x899006 PreTest
    AU4x899006_PreTest_Error = 64510855
    'AU4x899006 Test
    AU4x899006_Test_Error = 64510856
    'AU4x899006 TestComplete
    AU4x899006_TestComplete_Error = 64510857
  End Enum

#Region "Properties"
  Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
    Get
      ' Declares the unit as HTML-based, which fits every phase driving ApplicationManager's HTML
      ' container.
      Return enuAuType.Html
    End Get
  End Property

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return New System.Guid()
    End Get
  End Property

  ''' <summary>
  ''' Backed by pioPaths. PreInit, Init and TestComplete read the base URI and the folders through
  ''' it, so if it is Nothing the first phase that uses it fails with a wrapped error.
  ''' </summary>
  Protected Property Paths() As Component.Paths
    Get
      Return pioPaths
    End Get
    Set(ByVal value As Component.Paths)
      pioPaths = value
    End Set
  End Property
#End Region

#Region "Public methods"
  ''' <summary>
  ''' Check that the html file exists and initialize the html container
  ''' </summary>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    Dim objCommon As New Tools.Common
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    ' The page URL joins the base animated URI, the MES reference folder and the container file
    ' name. Init builds the same URL to load the page, so the two must stay in step.
    Try

      ' Check If the Html file exist
      Dim ReadyReturnState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

      ' If it is not, then we return the ReadyReturnState variable
      If ReadyReturnState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return ReadyReturnState

      ' Initialize the html file
      ApplicationManager.InitHtmlContainer(Resources.Title)

    Catch objEx As WindowsApplicationException
      ' An exception that is already a WindowsApplicationException keeps its own error number and
      ' is rethrown with its stack trace, not wrapped again.
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch objEx As Exception
      ' Any other exception is wrapped, numbered for this phase and logged before it is thrown.
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_PreInit_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw objExc
    Finally
      objCommon = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' This is reached only when the page exists and the container was set up. The final state is
    ' whatever the base class returns.
    Return MyBase.PreInit()
  End Function

  ''' <summary>
  ''' Initialize the assigned unit.
  ''' Copy and Extract the html file
  ''' </summary>
  Public Overrides Function Init() As AssignedUnit.ReadyState
    Dim objFoldersInfosList As FolderInfos
    Dim objFileInfos As FileInfos
    Dim objCommon As New Tools.Common
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Try

      ' Define FoldersInfosList for copy and extract the html file
      objFoldersInfosList = New FolderInfos
      ' The archive is read from the Anims subfolder of the source path.
      objFoldersInfosList.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
      ' The destination lies under Paths.WorkingFolder(Resources), the folder that TestComplete empties.
      objFoldersInfosList.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
      ' Only one source/destination file pair is registered, with both names taken from resources.
      objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      ' The copy runs first. The extraction that follows reads the archive from the source folder,
      ' combined with File_SourceName_1, and writes into the destination folder that TestComplete
      ' later empties.
      objFoldersInfosList.FileInfosList.Add(objFileInfos)

      ' Call the FileCopy method
      FileSystem.FileCopy(objFoldersInfosList)

      ' Call the ExtractFile method
      FileSystem.ExtractFile(Path.Combine(objFoldersInfosList.SourceFolder, Resources.GetStringValue("File_SourceName_1")), objFoldersInfosList.DestinationFolder, True)

      ' Path of the page to load in the html container
      ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

    Catch objEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch objEx As Exception
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_Init_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw objExc
    Finally
      ' The Finally clears these local references whether Init succeeds or throws.
      objFoldersInfosList = Nothing
      objFileInfos = Nothing
      objCommon = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    ' If copy, extraction or SetContentPath fails, this line is never reached, and the caller gets
    ' the wrapped exception instead of a ready state.
    Return MyBase.Init()
  End Function

  ''' <summary>
  ''' Complete the initialisation
  ''' </summary>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
    ' Nothing runs inside the Try, so the result of this phase comes only from
    ' MyBase.InitComplete.
    Try

    Catch objEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch objEx As Exception
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_InitComplete_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw objExc
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function

  ''' <summary>
  ''' Prepare the test of the assigned unit
  ''' </summary>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
    ' As in InitComplete, the Try is empty and the base PreTest decides the result.
    Try

    Catch objEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch objEx As Exception
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_PreTest_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw objExc
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest()
  End Function

  ''' <summary>
  ''' Define the test in AssignedUnit.
  ''' </summary>
  Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
    ' A new Result replaces whatever the caller passed by reference, so the score and message
    ' below are always fresh.
    Try

      ' Define the result of the user
      result = New Result

      'Get Score and Feedback.
      If CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True Then
        ' The score is all or nothing. It is 100 when the Bravo variable converts to True and 0
        ' otherwise, with no partial credit.
        result.Score = 100
      Else
        result.Score = 0
      End If

      ' NoCheck is read only when the answer fails, where it picks the feedback text.
      Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

      'Get instructions status
      Dim strItemChecked As String
      ' On success, the ItemsChecked list goes into the well-done template as is. On failure,
      ' ItemsNotChecked is HTML-encoded before it goes into a response template.
      If result.Score = 100 Then
        strItemChecked = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
        'Display Html result page
        result.Message = My.Component.Test.CreateMESItems( _
              Resources.GetBaseStringValue("Html_WellDone_MES"), strItemChecked)
      Else
        strItemChecked = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
        ' For example, Bravo false and NoCheck true gives Html_Response_A_MES, while Bravo false
        ' and NoCheck false gives Html_Response_B_MES.
        If blnNoCheck = True Then
          result.Message = My.Component.Test.CreateMESItems( _
                Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemChecked))
        Else

          result.Message = My.Component.Test.CreateMESItems( _
                Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemChecked))
        End If

      End If

    Catch objEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch objEx As Exception
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_Test_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Test")
      Throw objExc
    End Try
    ' Unlike the other phases, Test returns Ok directly and does not call the base class.
    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

  ''' <summary>
  ''' Close the explorer window, empty the test folder and close the html container
  ''' </summary>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    ' msg is filled only when the cleanup below fails.
    Dim msg As New MessageBoxContent
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    ' The inner Try turns any cleanup failure into a request for manual action instead of an
    ' exception.
    Try

      ' If the test folder cannot be emptied, ask for a manual action
      Try
        ' Close the explorer window
        My.Component.TestComplete.CloseExplorerWindow(Resources)

        ' Delete all the files of the test folder
        FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
      Catch objEx As Exception
        ' The user is shown a warning with an OK button. In this path the phase returns early, so
        ' CloseHtmlContainer and the base TestComplete are skipped.
        msg.Message = Resources.GetStringValue("General_Message_AP")
        msg.Title = Resources.GetStringValue("MessageBox_Title_Warning")
        msg.Buttons = MessageBoxButtons.OK
        msg.Icon = MessageBoxIcon.Exclamation
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
      End Try

      ' Close the html container
      ApplicationManager.CloseHtmlContainer()

    Catch objEx As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch objEx As Exception
      ' This handler is reached only by errors from CloseHtmlContainer, since cleanup failures
      ' were already handled by the inner Try.
      Dim objExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
      objExc.ErrorNumber = enuExceptionNumber.AU4x899006_TestComplete_Error
      Trace.TraceError("Error : " & objExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw objExc
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    ' Reached after the explorer window, the working folder and the container have all been dealt
    ' with. The base class then gives the final state.
    Return MyBase.TestComplete()
  End Function
#End Region
End Class
