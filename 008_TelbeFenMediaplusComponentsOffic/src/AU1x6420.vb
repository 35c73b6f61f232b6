' Runs one graded exercise on a Microsoft Access database through the assigned-unit lifecycle:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete, each overriding the base class.
' PreInit empties the working folder and passes userParameters to the save steps, and TestComplete
' later passes that same instance to the restore steps. Init copies the source file into the
' working folder and opens it in Access. InitComplete opens the report in design view and records
' the table's field names in initFieldTable, which PreTest compares against. PreTest checks the
' database, table, report, section and four labels, and Test scores the labels the learner has
' selected.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Friend Class AU1x6420
    Inherits AssignedUnitModel




    ''' <summary>
    ''' Shared across phases: the PreInit save calls and the TestComplete restore calls both receive
    ''' this instance, so it must not be replaced between them.
    ''' </summary>
    Private userParameters As New Tools.UserParameters()
    ''' <summary>
    ''' Helper used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common()
    Private dialogbox As New Tools.DialogBox()
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete. If InitComplete never ran,
    ''' PreTest's FieldTableOK compares against this empty list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString()

	Public Overrides ReadOnly Property Guid() As System.Guid
		Get

		End Get
	End Property

#Region " Propriétés "

	''' <summary>
	''' Holds the source path, the working folder and the keyed file paths that every phase reads.
	''' The key "File_DestinationName_1" is used in Init, PreTest and TestComplete.
	''' </summary>
	Protected Property Paths() As Access.Component.Paths
		Get
			Return Me.pioPaths
		End Get
		Set(ByVal Value As Access.Component.Paths)
			Me.pioPaths = Value
		End Set
		
	End Property

	
#End Region

#Region " Etapes de l'unité affectée "

	''' <summary>
	''' Stops at the first non-Ok ReadyState and returns it unchanged. Resources are initialised and
	''' the application validated before anything on disk or in the user's settings is touched. On
	''' success the result comes from the base PreInit.
	''' </summary>
	Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
		
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
		Try

			Dim ru As Base.AssignedUnit.ReadyState

			ru = My.Component.PreInit.initAU(Resources)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ru
			End If
			ru = My.Component.PreInit.IsValidApplication
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
				Return ru
			End If
			' Clears the working folder so that Init's copy starts from an empty destination.
			common.emptyTheFolder(Paths.WorkingFolder)
			' These save steps receive userParameters, so TestComplete can hand the same object
			' back to RestoreParamDatabase and RestoreParamUser.
			My.Component.PreInit.SaveRegistryValues(userParameters)
			My.Component.PreInit.CommonTasks()
			My.Component.PreInit.SaveParamUser(userParameters)
			My.Component.PreInit.FinalTasks(userParameters)
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw
		Catch ex As Exception
			Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
			newEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
			Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_PreInit_Error
			Trace.TraceError("Error : " & newEx.ToString)
			
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
			Throw newEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
		Return MyBase.PreInit

		
	End Function

	''' <summary>
	''' Copies the exercise file into the working folder, opens it in Access and returns the base
	''' Init result. Every exit, including the early return, passes through the Finally that clears
	''' the locals.
	''' </summary>
	Public Overrides Function Init() As Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
		Dim ru As Base.AssignedUnit.ReadyState
		Dim fils As Base.Component.FileInfos
		Dim frs As Base.Component.FolderInfos
		Try
			ru = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
				Return ru
			End If

			' Describes a single copy from Paths.SourceFilePath to Paths.WorkingFolder. The file
			' names come from the resource keys File_SourceName_1 and File_DestinationName_1.
			frs = New Base.Component.FolderInfos
			frs.SourceFolder = Paths.SourceFilePath
			frs.DestinationFolder = Paths.WorkingFolder

			fils = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue( _
			"File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
			frs.FileInfosList.Add(fils)
			Base.Component.FileSystem.FileCopy(frs, False)


			' Opens the path that Paths stores under the same key as the copy's destination name.
			' The rest of the lifecycle expects this database to be the current one.
			My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

			My.Component.Init.FinalTasks()
		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
			Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
			newEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_Init_Error
			Trace.TraceError("Error : " & newEx.ToString)
			
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
			Throw newEx
		Finally
			fils = Nothing
			frs = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
		Return MyBase.Init
	End Function


	''' <summary>
	''' Prepares the opened database for the learner and takes the field snapshot that PreTest
	''' relies on. A non-Ok result from either CommonTasks or FinalTasks is returned without calling
	''' the base method.
	''' </summary>
	Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

		Dim ru As Base.AssignedUnit.ReadyState
		Try

			ru = My.Component.InitComplete.CommonTasks()
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return ru
			End If
			' Selects the report named by Var_Report and opens it in design view, so the exercise
			' starts with that report ready for editing.
			My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
			My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)
			' Records the field names of Var_Table at this point, before the learner works.
			' PreTest's FieldTableOK later compares the table against this list.
			initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
			ru = My.Component.InitComplete.FinalTasks()
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
				Return ru
			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw
		Catch ex As Exception
			Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
			newEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_InitComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)
			
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
			Throw newEx
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
		Return MyBase.InitComplete

	End Function

	''' <summary>
	''' A chain of gate checks in which the first non-Ok ReadyState is returned. The order matters:
	''' the database must be open before any object check runs, and the report must exist and be
	''' open before its section and controls are inspected.
	''' </summary>
	Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

		Dim ru As Base.AssignedUnit.ReadyState
		Try

			' Verifie que le fichier contienne les objets attendus 
			' (pour eviter de distribuer des exos qui ne sont pas completement termines)

			ru = My.Component.PreTest.CommonTasks

			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' Brings Access to the foreground before its state is inspected.
			My.Component.ApplicationManager.Activate()
			ru = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' The table and the report named in the resources must both exist in the opened
			' database.
			ru = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' The report must be open and activated, since Test reads its section and controls
			' through the open Reports collection.
			ru = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' On verifie que tout est clos dans Access
			ru = My.Component.PreTest.IsInEditMode(False)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' The table and the report are each checked against the mode that IsValidMode expects
			' for its object type.
			ru = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' Test reads controls from the group level 1 header, so this section must exist before
			' the label checks run.
			ru = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If
			' The four labels named Var_Label1Name to Var_Label4Name must exist in that header.
			' They are the same four names that Test looks for among the selected controls.
			ru = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label1Name"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label2Name"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			ru = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label3Name"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If
			ru = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_Label4Name"), Microsoft.Office.Interop.Access.AcControlType.acLabel)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If


			'' --- VERIFICATION DES CHAMPS

			ru = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

			' --- NE RIEN METTRE EN DESSOUS DE CECI --- 

			ru = My.Component.PreTest.FinalTasks()
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
				Return ru
			End If

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
			newEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_PreTest_Error
			Trace.TraceError("Error : " & newEx.ToString)
			
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
			Throw newEx
		End Try

		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
		Return MyBase.PreTest

	End Function

	''' <summary>
	''' Grades the learner's selection in the report's group level 1 header. A wrong answer is not
	''' an error: Html_Response_A and Html_Response_B both return an Ok ReadyState with Score left
	''' unset, and only the full match sets Score to 100.
	''' </summary>
	Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
		Dim appReport As Microsoft.Office.Interop.Access.Report = Nothing
		Dim sectReport As Microsoft.Office.Interop.Access.Section = Nothing
		Dim i As Integer = 0
		Dim label1 As Boolean = False
		Dim label2 As Boolean = False
		Dim label3 As Boolean = False
		Dim label4 As Boolean = False

		' Assigned before the Try, so the caller's ByRef result is a fresh object even if reading
		' the report throws.
		result = New Interfaces.AssignedUnit.Result
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
		Try
			appReport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
			' Only controls in the group level 1 header are graded; selections in other sections
			' are ignored.
			sectReport = appReport.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
			Dim y As Integer
			' Example: selecting the four named labels plus one text box sets all four flags but
			' makes i = 5, which gives Html_Response_B. Selecting only three of the labels leaves
			' one flag False, which gives Html_Response_A.
			For y = 0 To sectReport.Controls.Count - 1
				If isControlSelected(sectReport.Controls.Item(y)) Then

					' Only Label controls can set a flag. Any other selected control still
					' increases i below.
					If (TypeOf sectReport.Controls.Item(y) Is Microsoft.Office.Interop.Access.Label) Then
						' Names are compared case-insensitively by lowering both sides.
						If CType(sectReport.Controls.Item(y), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label1Name").ToLower Then
							label1 = True
						End If
						If CType(sectReport.Controls.Item(y), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label2Name").ToLower Then
							label2 = True
						End If
						If CType(sectReport.Controls.Item(y), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label3Name").ToLower Then
							label3 = True
						End If
						If CType(sectReport.Controls.Item(y), Microsoft.Office.Interop.Access.Label).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Label4Name").ToLower Then
							label4 = True
						End If
					End If

					' Counts every selected control in the section, whatever its type.
					i = i + 1
				End If
			Next
			' Missing any of the four required labels is reported first, before the count check.
			If Not label1 Or Not label2 Or Not label3 Or Not label4 Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
				Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			End If
			' With all four flags set, a count of exactly four means nothing else in the section
			' is selected.
			If i <> 4 Then
				result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
				Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
				Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
			Else
				result.Score = 100
				result.Message = My.Component.Resources.AuResources.HtmlWellDone
			End If

		Catch ex As WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw
		Catch ex As Exception
			Dim newEx As WindowsApplicationException
			newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_Test_Error
			Trace.TraceError("Error : " & newEx.ToString)
			Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
			Throw newEx
		Finally
			' Drops the Access object references on every exit path.
			appReport = Nothing
			sectReport = Nothing
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
		Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' Undoes the session: restores the saved settings, closes files and finishes with finalTasks
	''' on the working folder. On success it returns the base TestComplete result.
	''' </summary>
	Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

		Dim ru As Base.AssignedUnit.ReadyState
		Try


			ru = My.Component.TestComplete.CommonTasks()
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				' When CommonTasks returns None rather than Ok, the working folder's files are
				' still closed before returning. If that closing fails, its own result is returned
				' instead of ru.
				If ru.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
					Dim ruClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
					If ruClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
						Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
						Return ruClose
					End If
				End If
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ru
			End If

			' Database parameters are restored before the working file is closed, and user
			' parameters are restored after the other files are closed.
			My.Component.TestComplete.RestoreParamDatabase(userParameters)
			My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

			ru = My.Component.TestComplete.CloseOtherFiles()
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ru
			End If
			My.Component.TestComplete.RestoreParamUser(userParameters)
			ru = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
			If ru.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
				Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
				Return ru
			End If
			My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

		Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw
		Catch ex As Exception
			Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException
			newEx = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
			newEx.ErrorNumber = [enuExceptionNumber].AU1x6420_TestComplete_Error
			Trace.TraceError("Error : " & newEx.ToString)
			
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
			Throw newEx
		End Try
		Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
		Return MyBase.TestComplete

	End Function


	''' <summary>
	''' Reads the control's InSelection property by late-bound reflection, then converts it to text
	''' and then to Boolean. Any exception, such as a control without that property or a value CBool
	''' cannot parse, is treated as not selected.
	''' </summary>
	Private Function isControlSelected(ByVal Control As Object) As Boolean
		Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isControlSelected")

		Try
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isControlSelected", "True")
			Return CBool(Control.GetType().InvokeMember("InSelection", Reflection.BindingFlags.GetProperty, Nothing, Control, New Object() {}).ToString)
		Catch ex As Exception
			Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isControlSelected", "False")
			Return False
		End Try

	End Function
#End Region
	
	''' <summary>
	''' One error number per lifecycle phase. The matching value is assigned to ErrorNumber when
	''' that phase wraps an unexpected exception.
	''' </summary>
	Private Enum enuExceptionNumber
	AU1x6420_PreInit_Error = 44507171
	AU1x6420_Init_Error = 44507172
	AU1x6420_InitComplete_Error = 44507173
	AU1x6420_PreTest_Error = 44507174
	AU1x6420_Test_Error = 44507175
	AU1x6420_TestComplete_Error = 44507176
End Enum

End Class
