' Implements an HTML-type assigned unit that shows an animated page in the component's shared HTML
' container and scores it by reading variables from the page's "flash" element. The lifecycle
' overrides are expected to run in order: PreInit checks that the page exists and creates the
' container, and Init copies and extracts the animation files into the working folder and points
' the container at the same page URL. Test builds the score and message from the page's variables,
' and TestComplete cleans up and closes the container. All six phases trace entry and exit, and
' unexpected errors are wrapped with a phase-specific number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU2x699008
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Helper used by PreInit and Init to build the page URL. Both must combine the same three parts,
  ''' or the existence check and the loaded content will differ.
  ''' </summary>
  Private Common As New Tools.Common

#Region "Properties"

  Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
    Get
      Return AssignedUnitModel.enuAuType.Html
    End Get
  End Property

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
    End Get
  End Property

  ''' <summary>
  ''' Shadows the base member of the same name and reads and writes the pioPaths backing value
  ''' directly.
  ''' </summary>
  Protected Shadows Property Paths() As Paths
    Get
      Return pioPaths
    End Get
    Set(value As Paths)
      pioPaths = value
    End Set
  End Property

#End Region

#Region "Enumeration"

  ''' <summary>
  ''' Error numbers, one per lifecycle phase, assigned to the WindowsApplicationException that wraps
  ''' an unexpected error in that phase.
  ''' </summary>
  Private Enum enuExceptionNumber

    AU2x699008_PreInit_Error = 22493260
    AU2x699008_Init_Error = 22493261
    AU2x699008_InitComplete_Error = 22493262
    AU2x699008_PreTest_Error = 22493263
    AU2x699008_Test_Error = 22493264
    AU2x699008_TestComplete_Error = 22493265

  End Enum

#End Region


#Region "Public Methods"

  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
    Try

      Dim xPathString As String = Me.Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))


      ' If the page is missing, the returned state is passed back unchanged, and both the
      ' container creation and the base PreInit are skipped.
      Dim xResult = My.Component.PreInit.IsHtmlFileExist(xPathString, Resources)
      'do not continue if the file source doesn't exist 
      If Not xResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return xResult
      Else
        My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
      End If

    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_PreInit_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
      Throw WAEx
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
    Return MyBase.PreInit
  End Function


  Public Overrides Function Init() As AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType().ToString, "Init")

    Dim FileInfos As FileInfos
    Dim FolderInfos As FolderInfos
    Try
      FolderInfos = New FolderInfos()
      ' Files come from the "Anims" subfolder of the source path. They go into a subfolder of the
      ' working folder named by the same MES reference used in the page URL.
      FolderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
      FolderInfos.DestinationFolder = System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
      FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

      FolderInfos.FileInfosList.Add(FileInfos)
      FileSystem.FileCopy(FolderInfos, False)
      ' Extracts the original source file, not the copy, into the destination folder.
      FileSystem.ExtractFile(System.IO.Path.Combine(FolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), FolderInfos.DestinationFolder, True)

      ' Uses the same URL that PreInit checked, so the container must already exist from PreInit.
      My.Component.ApplicationManager.HtmlContainer.SetContentPath(Me.Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "Init")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_Init_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "Init")
      Throw WAEx
    Finally
      ' Runs on success and on failure, clearing the locals before the method returns or rethrows.
      FolderInfos = Nothing
      FileInfos = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "Init")
    Return MyBase.Init
  End Function

  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
    Try
      My.Component.InitComplete.testSave = False
    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_InitComplete_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
      Throw WAEx
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
    Return MyBase.InitComplete()
  End Function


  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
    Try

    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_PreTest_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
      Throw WAEx
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
    Return MyBase.PreTest
  End Function

  Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
    Tracehelp.DebutTrace(Me.GetType().ToString, "Test")

    Try

      result = New Result()
      ' The page's "Bravo" variable is used as a boolean: true gives a score of 100, and false
      ' gives 0.
      result.Score = If(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), 100, 0)

      ' This is read only when the score is not 100, the only case that uses it.
      Dim CorrectResponse As Boolean = (result.Score <> 100) AndAlso My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"})

      ' On a full score, the checked items are inserted into the "well done" template, and Exit
      ' Try jumps past the rest of the block to the Ok return.
      If result.Score = 100 Then
        Dim ItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString

        result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), ItemsChecked)

        Exit Try
      End If

      ' Both non-perfect branches HTML-encode the unchecked items. They differ only in the
      ' template, which is A when "NoCheck" is true and B otherwise.
      Dim ItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString

      If CorrectResponse Then
        result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
      Else
        result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
      End If

    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "Test")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_Test_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "Test")
      Throw WAEx
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
    ' Test returns an Ok state directly instead of calling the base Test. The outcome is carried
    ' only by the ByRef result.
    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    Dim MessageBoxContent As New MessageBoxContent()
    Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
    Try
      ' This inner handler catches every failure from closing the explorer window or emptying the
      ' folder. Those failures never reach the outer handlers.
      Try
        My.Component.TestComplete.CloseExplorerWindow(Resources)

        FileSystem.EmptyTheFolder(Paths(Resources))


      Catch ex As Exception

        With MessageBoxContent
          .Message = Resources.GetStringValue("General_Message_AP")
          .Title = Resources.GetStringValue("MessageBox_Title_Warning")
          .Buttons = System.Windows.Forms.MessageBoxButtons.OK
          .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
        End With

        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
        ' Returning here asks the caller to show a warning dialog and wait for the user.
        ' CloseHtmlContainer and the base TestComplete are skipped, so the container stays open.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageBoxContent)

      End Try

      ' Only reached when cleanup succeeded. Only errors from this call reach the outer handlers.
      My.Component.ApplicationManager.CloseHtmlContainer()

    Catch ex As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
      WAEx.ErrorNumber = enuExceptionNumber.AU2x699008_TestComplete_Error
      Trace.TraceError("Error : " & WAEx.ToString)
      Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
      Throw WAEx
    End Try
    Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
    Return MyBase.TestComplete
  End Function

#End Region

End Class
