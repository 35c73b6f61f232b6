Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Assessment step that serves an animated HTML/Flash exercise: PreInit checks the page, Init
''' copies and extracts its files, Test scores from the animation's variables, and TestComplete
''' closes it and empties its folder.
''' </summary>
Friend Class AU2x699006
	Inherits AssignedUnitModel

       ''' <summary>
       ''' One error number per phase, so a logged error shows which phase failed. The values are
       ''' consecutive and must stay unique.
       ''' </summary>
       Private Enum enuExceptionNumber
           AU2x699006_PreInit_Error = &H1573840
           AU2x699006_Init_Error = &H1573841
           AU2x699006_InitComplete_Error = &H1573842
           AU2x699006_PreTest_Error = &H1573843
           AU2x699006_Test_Error = &H1573844
           AU2x699006_TestComplete_Error = &H1573845
       End Enum

       ''' <summary>
       ''' Common is created here because PreInit and Init both call its CombineUrl before anything
       ''' else sets it.
       ''' </summary>
       Public Sub New()
           Common = New AssignedUnits.Tools.Common
       End Sub

#Region "Protected properties"

       ''' <summary>
       ''' Reports the HTML unit kind, which matches the HTML container that PreInit sets up and
       ''' TestComplete closes.
       ''' </summary>
       Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
           Get
               Return enuAuType.Html
           End Get
       End Property

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get
		End Get
	End Property

       ''' <summary>
       ''' Common is shared by every phase of one instance. TestComplete replaces it with a new
       ''' instance before doing its own work.
       ''' </summary>
       Private Common As Tools.Common

#End Region

#Region "Private Properties"

       ''' <summary>
       ''' Overloads hides the inherited Paths with a typed view of the base field pioPaths. Reads
       ''' cast that field to Component.Paths, so the CType fails if pioPaths holds an object that
       ''' cannot convert to that type. Writes store straight into pioPaths, so base-class code
       ''' reading the field sees the same object.
       ''' </summary>
       Protected Overloads Property Paths() As Component.Paths
           Get
               Return CType(pioPaths, Component.Paths)
           End Get
           Set(value As Component.Paths)
               pioPaths = value
           End Set
       End Property

#End Region

#Region "Construction Paths"

       ''' <summary>
       ''' Builds the page URL, checks that the page exists, and only then creates the HTML
       ''' container titled from Resources. Init later gives the container the same three-part URL,
       ''' so the URL pieces must stay in step between the two methods.
       ''' </summary>
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           Dim strHtmlFilePath As String
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
           Try
               ' The URL has three parts: the animated-units base URI, the Var_MES_Reference
               ' resource string, and the container file name from the base resources.
               strHtmlFilePath = Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))
               Dim oState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(strHtmlFilePath, Resources)
               ' A failed existence check is returned as is, so the container is not set up and
               ' MyBase.PreInit is not reached.
               If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                   Return oState
               End If
               My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
               Throw
           Catch oEx As Exception
               ' Any other exception is wrapped with the PreInit error number and logged through
               ' Trace.TraceError before it is thrown.
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_PreInit_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
               Throw oWaEx
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
           ' On success the phase result is whatever the base PreInit returns.
           Return MyBase.PreInit()
       End Function

       ''' <summary>
       ''' Copies the unit's archive from the Anims source folder into a per-unit destination
       ''' folder, extracts it, and points the container at the page. The destination is
       ''' Paths(Resources) combined with the Var_MES_Reference value. TestComplete later empties
       ''' Paths(Resources), which removes this content.
       ''' </summary>
       Public Overrides Function Init() As AssignedUnit.ReadyState
           Dim objFolders As Base.Component.FolderInfos
           Dim objFiles As Base.Component.FileInfos
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
           Try
               objFolders = New Base.Component.FolderInfos()
               objFolders.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
               objFolders.DestinationFolder = IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))
               ' The file list holds a single entry, mapping the File_SourceName_1 resource name
               ' to the File_DestinationName_1 resource name.
               objFiles = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               objFolders.FileInfosList.Add(objFiles)
               ' The archive is copied first, then extracted from the source folder into the same
               ' destination folder.
               Base.Component.FileSystem.FileCopy(objFolders, False)
               ' The extraction reads the archive under its source name from the source folder,
               ' not the copy made just before.
               Base.Component.FileSystem.ExtractFile(IO.Path.Combine(objFolders.SourceFolder, Resources.GetStringValue("File_SourceName_1")), objFolders.DestinationFolder, True)
               ' The container is pointed at the page only after extraction, so it loads the
               ' freshly extracted content.
               My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
               Throw
           Catch oEx As Exception
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_Init_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
               Throw oWaEx
           Finally
               ' The Finally block releases both locals on every exit, including the two rethrow
               ' paths.
               objFolders = Nothing
               objFiles = Nothing
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
           Return MyBase.Init()
       End Function

       ''' <summary>
       ''' Sets the shared testSave flag to False before deferring to the base InitComplete.
       ''' </summary>
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
           Try
               My.Component.InitComplete.testSave = False
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
               Throw
           Catch oEx As Exception
               ' The message text is the same as Init's, so only the InitComplete error number
               ' tells these two phases apart in a log.
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_InitComplete_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
               Throw oWaEx
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
           Return MyBase.InitComplete()
       End Function

#End Region

#Region "Test"

       ''' <summary>
       ''' The Try block holds no statements, so this phase only traces and returns the base PreTest
       ''' result.
       ''' </summary>
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
           Try
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Throw
           Catch oEx As Exception
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_PreTest_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
               Throw oWaEx
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
           Return MyBase.PreTest()
       End Function

       ''' <summary>
       ''' Reads the animation's variables through the container's "flash" member and turns them
       ''' into a score and an HTML message. Every failure in reading or converting them surfaces as
       ''' a Test_Error exception.
       ''' </summary>
       Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim bNoCheck As Boolean
           Dim strItemsNotChecked As String
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
           Try
               ' result is replaced with a new Result before any variable is read, so nothing from
               ' an earlier attempt is kept.
               result = New Interfaces.AssignedUnit.Result
               ' Scoring is all or nothing: 100 when the animation's "Bravo" variable is true,
               ' otherwise 0. A value that cannot convert to Boolean ends up as a Test_Error
               ' exception.
               result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), Boolean), 100, 0)
               ' "NoCheck" only decides which failure message is used below.
               bNoCheck = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}), Boolean)
               ' AndAlso short-circuits, so NoCheck is read only when Score is 0. For example,
               ' Bravo true gives Score 100, bNoCheck False and the WellDone message. Bravo false
               ' with NoCheck true gives Score 0 and response A. Bravo false with NoCheck false
               ' gives Score 0 and response B.
               If result.Score = 100 Then
                   ' On success the "ItemsChecked" value goes into the WellDone template without
                   ' encoding. If the animation returns Nothing here, ToString throws and the call
                   ' ends as a Test_Error.
                   strItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                   result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strItemsNotChecked)
               Else
                   ' On failure the message lists the items read from "ItemsNotChecked",
                   ' HTML-encoded before being inserted.
                   strItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()
                   ' NoCheck true selects response A, otherwise response B. Both get the same
                   ' item list.
                   If bNoCheck Then
                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemsNotChecked))
                   Else
                       result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemsNotChecked))
                   End If
               End If
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
               Throw
           Catch oEx As Exception
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_Test_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
               Throw oWaEx
           End Try
           ' The "Ok" marker is traced only when scoring finished without an exception.
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
           ' Test returns Ok directly instead of calling the base implementation.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       ''' <summary>
       ''' Cleanup runs in two stages. In the first, any exception, including a
       ''' WindowsApplicationException, is turned into a ShowDialogAndWaitForManualAction state that
       ''' carries a warning box. In that case the container is not closed and the base TestComplete
       ''' is not called.
       ''' </summary>
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           ' The message box content is built before the Try but is used only when cleanup fails.
           Dim objMessageBox As New Base.V1.Forms.MessageBoxContent
           Common = New Tools.Common()
           Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
           Try
               ' The explorer window is closed before the folder is emptied. If closing throws,
               ' emptying is skipped and the warning state is returned.
               My.Component.TestComplete.CloseExplorerWindow(Resources)
               Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
           Catch oEx As Exception
               ' The end trace for this path carries the state name as its marker, so a log shows
               ' that manual action was requested.
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
               objMessageBox.Message = Resources.GetStringValue("General_Message_AP")
               objMessageBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
               objMessageBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
               objMessageBox.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
               ' The warning text and title come from the unit's resources. The dialog has a
               ' single OK button and an exclamation icon.
               Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMessageBox)
           End Try
           Try
               ' The HTML container is closed only after the cleanup above succeeded.
               My.Component.ApplicationManager.CloseHtmlContainer()
           Catch oEx As WindowsApplicationException
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Throw
           Catch oEx As Exception
               Dim oWaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oEx)
               oWaEx.ErrorNumber = enuExceptionNumber.AU2x699006_TestComplete_Error
               Trace.TraceError("Error : " & oWaEx.ToString())
               Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
               Throw oWaEx
           End Try
           Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
           ' The base TestComplete result is returned only when both cleanup and closing the
           ' container succeeded.
           Return MyBase.TestComplete()
       End Function

#End Region

End Class
