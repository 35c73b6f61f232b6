' Drives one Access exercise through the AssignedUnitModel lifecycle. PreInit validates the
' environment, empties the working folder and saves registry and user settings into userParams.
' Init copies a template database into the working folder and opens it, and InitComplete opens the
' report in design view and records the table's field names. PreTest runs a chain of checks that
' stops at the first non-Ok state, Test grades the line controls of the report's first group
' header, and TestComplete restores the saved settings and closes files. The phases share
' userParams, initFieldTable and Paths, so each assumes the earlier ones have run in that order.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports OfficeInterop = Microsoft.Office.Interop
Friend Class AU1x6413
    Inherits AssignedUnitModel

#Region "Attributs"
    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, then handed back in
    ''' TestComplete to RestoreParamDatabase and RestoreParamUser, so the same instance must live
    ''' across the whole lifecycle.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, read the table's field names and identify
    ''' control types while counting lines.
    ''' </summary>
    Private commonTool As New Tools.Common
    Private dialogTool As New DialogBox
    ''' <summary>
    ''' Field names of the table captured in InitComplete; PreTest passes them to FieldTableOK to
    ''' compare against the table's current state.
    ''' </summary>
    Private initFieldTable As New MyListOfString
#End Region

#Region " "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

#Region "Properties"
    ''' <summary>
    ''' Shadows hides the inherited member of the same name, so every Paths use in this class reads
    ''' and writes pioPaths, both as an object with folder properties and as a lookup by key such as
    ''' "File_DestinationName_1".
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Cycle de vie"
    ''' <summary>
    ''' Runs the environment checks first and returns their non-Ok state before anything is touched,
    ''' so a failed check leaves the working folder and saved settings unchanged.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace with the same name, so each DebutTrace is paired
        ' with exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim IsValidated As AssignedUnit.ReadyState
            IsValidated = My.Component.PreInit.initAU(Resources)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IsValidated
            End If

            IsValidated = My.Component.PreInit.IsValidApplication()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IsValidated
            End If

            ' The folder is emptied here so that the template copy in Init lands in a folder
            ' holding no older files.
            commonTool.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values are captured before CommonTasks runs, so the state saved is the one
            ' found before this unit changes anything.
            My.Component.PreInit.SaveRegistryValues(userParams)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase sets its own value from enuExceptionNumber, so the caller can tell from
            ' the number alone which phase failed.
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base implementation is reached only when every step above succeeded without an early
        ' return.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can release both references whatever path
        ' leaves the method.
        Dim fiCopy As Base.Component.FileInfos
        Dim fisCopy As Base.Component.FolderInfos
        Try
            Dim IsValidated As AssignedUnit.ReadyState
            IsValidated = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return IsValidated
            End If

            '---- Copy 01 : copie du template (base de donnée)------------------

            ' Get Infos of Template File    
            fisCopy = New Base.Component.FolderInfos()
            fisCopy.SourceFolder = Paths.SourceFilePath     ' à mettre dans le dossier proxy
            fisCopy.DestinationFolder = Paths.WorkingFolder ' à mettre dans le dossier de travail

            ' The source and destination file names both come from resources; the destination name
            ' is also the key used with Paths to open the copied database and later to test and
            ' close it.
            fiCopy = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' After this entry is added the list holds one file. The copy that follows passes
            ' False, so it does not overwrite; the open that follows passes False as Access's
            ' exclusive flag, opening the copy non-exclusively, and FinalTasks runs only once the
            ' database is open.
            fisCopy.FileInfosList.Add(fiCopy)

            ' Run the copy of files
            Base.Component.FileSystem.FileCopy(fisCopy, False)  ' True: overwrites existing files 

            '---------------------------------------------------------------------
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally

            fiCopy = Nothing
            fisCopy = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Must run after Init has opened the database, because it works on the report and table inside
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim IsValidated As AssignedUnit.ReadyState
            IsValidated = My.Component.InitComplete.CommonTasks()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return IsValidated
            End If

            ' Selecting the report and then opening it in design view leaves it as the open,
            ' active object that PreTest later checks with isObjectOpened, isObjectActivated and
            ' IsValidMode.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(OfficeInterop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcView.acViewDesign)
            ' The result replaces the empty list created with the field, so PreTest's field check
            ' depends on this line having run.
            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            IsValidated = My.Component.InitComplete.FinalTasks()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return IsValidated
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first non-Ok state is returned at once; the order moves
    ''' from the database being open, to the objects existing and being open, to their mode and
    ''' content, so later checks can assume earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim IsValidated As AssignedUnit.ReadyState
            IsValidated = My.Component.PreTest.CommonTasks()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If
            ' The application is activated before the checks so that checks about the open and
            ' active object run against its window.
            My.Component.ApplicationManager.Activate()
            ' Teste si la base est ouverte
            IsValidated = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The copied database is located through the same Paths key that Init used to open it.
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Base non ouverte
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If
            ' Test de l'Etat de la méthodologie
            IsValidated = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), OfficeInterop.Access.AcObjectType.acTable)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            IsValidated = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcObjectType.acReport)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            ' Test reads the report through the Reports collection, which needs the report open,
            ' so this check and the existence check above guard that access.
            IsValidated = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcObjectType.acReport)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            IsValidated = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcObjectType.acReport)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            ' The False argument is passed through unchanged; its meaning rests in IsInEditMode.
            IsValidated = My.Component.PreTest.IsInEditMode(False)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            IsValidated = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), OfficeInterop.Access.AcObjectType.acTable)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            IsValidated = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcObjectType.acReport)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Mode Incorrect
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            ' Test de l'objet de base : la table
            IsValidated = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            ' Teste si la section de l'état a été déplacée
            IsValidated = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), OfficeInterop.Access.AcSection.acGroupLevel1Header)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            ' Teste que les champs non supprimés, ou vidé de contenu
            IsValidated = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

            IsValidated = My.Component.PreTest.FinalTasks()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return IsValidated
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The returned ReadyState is Ok whenever grading completes, pass or fail; the grade itself
    ''' travels in result, whose Message names the case and whose Score is set to 100 only on the
    ''' success path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim Report As OfficeInterop.Access.Report = Nothing
        Dim Section As OfficeInterop.Access.Section = Nothing
        Dim Line As OfficeInterop.Access.Line = Nothing
        Dim countLines As Integer = 0
        ' A new Result is created before anything else, so the caller's reference is replaced even
        ' if an exception follows.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' tester si une ligne est présente
            Report = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            ' Only line controls in the first group-level header are counted; lines in other
            ' sections of the report are ignored.
            Section = Report.Section(OfficeInterop.Access.AcSection.acGroupLevel1Header)
            ' countLine also fills Line with the last line it found, which Test uses only when
            ' exactly one line exists; if counting throws it returns 0, so an error here is graded
            ' as Html_Response_A.
            countLines = countLine(Section, Line)
            If countLines = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For example two line controls in the section give countLines = 2 and the
            ' Html_Response_B message; with no Score set on this path the 100 below is never
            ' reached.
            If countLines > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' tester si la ligne est cachée
            If Line.Height <> 0 Then
                ' Reached only with exactly one line, so Line is that line; any height other than
                ' exactly 0 gives Html_Response_C, and only a height of 0 reaches the full score.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        Finally
            ' References to the COM objects are dropped on every exit path, including the early
            ' returns above.
            Report = Nothing
            Section = Nothing
            Line = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The two branches differ: when CommonTasks is not Ok, only a None state triggers closing the
    ''' working-folder files and the saved settings are not restored; when it is Ok, the full
    ''' cleanup runs.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim IsValidated As AssignedUnit.ReadyState
            IsValidated = My.Component.TestComplete.CommonTasks()
            If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState
                    ' If this close fails, its own state is returned instead of CommonTasks' None
                    ' state, so the caller sees the more specific failure.
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return IsValidated
            Else
                ' Database parameters are restored before the working file is closed, while the
                ' database is still open.
                My.Component.TestComplete.RestoreParamDatabase(userParams)
                My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
                IsValidated = My.Component.TestComplete.CloseOtherFiles()
                If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return IsValidated
                End If

                ' User parameters are restored after the other files are closed; the working
                ' folder is then cleared of open files and finalTasks gets the same folder.
                My.Component.TestComplete.RestoreParamUser(userParams)
                IsValidated = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                If Not IsValidated.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return IsValidated
                End If
                My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException
            myEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU1x6413_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ' Prototype from helper

    Public Function countLine(ByVal section As OfficeInterop.Access.Section, ByRef Line As OfficeInterop.Access.Line) As Integer
        ' Walks every control of the section by index and counts those whose type commonTool
        ' reports as acLine; for example a section with a label and two lines returns 2 and leaves
        ' Line set to the second line found. Any exception returns 0, even if some lines were
        ' already counted and Line was already set.
        Dim returnValue As Integer = 0
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "countLine")
            For i As Integer = 0 To section.Controls.Count - 1
                If commonTool.getControlType(section.Controls(i)) = OfficeInterop.Access.AcControlType.acLine Then
                    Line = section.Controls(i)
                    returnValue += 1
                End If
            Next
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countLine", "0")
            Return 0
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "countLine", returnValue.ToString)
        Return returnValue
    End Function

#Region "Exception"
    ''' <summary>
    ''' One value per lifecycle phase, consecutive from PreInit to TestComplete, each set as
    ''' ErrorNumber by the matching phase's catch block.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6413_PreInit_Error = 44507135
        AU1x6413_Init_Error = 44507136
        AU1x6413_InitComplete_Error = 44507137
        AU1x6413_PreTest_Error = 44507138
        AU1x6413_Test_Error = 44507139
        AU1x6413_TestComplete_Error = 44507140
    End Enum
#End Region

End Class
