' Runs one graded exercise in Access through a fixed sequence of phase overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and saves
' settings, Init copies the source database into that folder and opens it, and InitComplete opens
' the exercise form in design view, records the table's fields and tags one label. PreTest checks
' the application, database, table and form, and Test grades the form into a Result. TestComplete
' restores the saved settings and closes files. The phases share userParameters (saved in PreInit,
' restored in TestComplete), initFieldTable (filled in InitComplete, checked in PreTest) and the
' label Tag (set in InitComplete, read in Test), so they must run in this order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Each override follows the same pattern: it traces entry, returns the first non-Ok ReadyState it
''' meets, and otherwise finishes by returning the base class's result for that phase (Test builds
''' its own instead).
''' </summary>
Friend Class AU1x6402
    Inherits AssignedUnitModel

    ''' <summary>
    ''' This one instance is filled during PreInit and read back by the restore calls in
    ''' TestComplete, so it must live for the whole run and must not be replaced between those
    ''' phases.
    ''' </summary>
    Private userParameters As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names; PreTest
    ''' passes it to FieldTableOK, so if InitComplete did not run, that check sees an empty list.
    ''' </summary>
    Private initFieldTable As New MyListOfString

    ''' <summary>
    ''' Each phase tags the exceptions it wraps with its own number, so ErrorNumber identifies the
    ''' phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6402_PreInit_Error = 44507068
        AU1x6402_Init_Error = 44507069
        AU1x6402_InitComplete_Error = 44507070
        AU1x6402_PreTest_Error = 44507071
        AU1x6402_Test_Error = 44507072
        AU1x6402_TestComplete_Error = 44507073
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base member of the same name and reads and writes pioPaths directly; the code uses
    ''' its WorkingFolder, its SourceFilePath and its string-keyed default property.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Validates the resources and the application, clears the working folder, then stores the
    ''' current settings in userParameters; the first failing check ends the phase with its state,
    ''' and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            ' The trace is closed before every early return so that each DebutTrace is paired with
            ' a FinTrace on every exit path.
            Dim state As ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            'Efface le répertoire de travail
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            ' The working folder has just been emptied, so the copy made in Init lands in a clean
            ' folder; these calls fill userParameters, which TestComplete later passes to its
            ' restore calls.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with a bare
            ' Throw, which keeps their ErrorNumber and stack trace unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the original as inner
            ' exception, numbered for this phase and logged before it is thrown.
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_PreInit_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when every step succeeded; the final state then comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the exercise database from the source path into the working folder and opens it in
    ''' the Access instance; a failed CommonTasks check stops the phase before any file is touched.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim myFile As FileInfos
        Dim Files As FolderInfos

        Try
            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return state
            End If
            ' One FileInfos entry is built, taking the file named by the File_SourceName_1
            ' resource in SourceFilePath to WorkingFolder under the name from the
            ' File_DestinationName_1 resource.
            Files = New FolderInfos
            Files.SourceFolder = Me.Paths.SourceFilePath
            Files.DestinationFolder = Me.Paths.WorkingFolder
            myFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"),
                                   My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            Files.FileInfosList.Add(myFile)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(Files, False)

            ' The path comes from the Paths lookup for the key File_DestinationName_1, the same
            ' key whose resource value named the copy's destination.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_Init_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newException
        Finally
            ' Finally runs on the early return, on success and on both rethrow paths, so the local
            ' references are dropped on every exit.
            myFile = Nothing
            Files = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Prepares the opened database for grading: it shows the exercise form in design view,
    ''' captures the table's field names for PreTest and marks the target label so Test can find it.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim myform As Microsoft.Office.Interop.Access.Form = Nothing
        Try
            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

            'ouvre le formulaire de travail qui est attendu de la part du candidat
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form is opened in design view, and the label's Tag is set while it is in that
            ' view.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcFormView.acDesign)

            'permet la recuperation de tous les champs du formulaire
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'marque le label de l'énoncé 1 pour pouvoir le retrouver sans ambiguité lors de l'évaluation
            myform = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' Both names are lowercased before comparing, so a label named "Label1" matches a
            ' resource value "LABEL1"; controls that are not labels are skipped, every matching
            ' label is tagged, and if none matches nothing is tagged.
            Dim i As Integer
            For i = 0 To myform.Controls.Count - 1
                If TypeOf myform.Controls.Item(i) Is Microsoft.Office.Interop.Access.Label Then
                    If CType(myform.Controls.Item(i), Microsoft.Office.Interop.Access.Label).Name.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_LabelName").ToLower() Then
                        ' Test later compares the Tag with this exact string, using a
                        ' case-sensitive equality check.
                        CType(myform.Controls.Item(i), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR"
                    End If
                End If
            Next

            ' Unlike PreInit and Init, this phase checks the state FinalTasks returns and returns
            ' early if it is not Ok.
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_InitComplete_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newException
        Finally
            ' Drops the form reference on every exit path, including the early returns and the
            ' exceptions.
            myform = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs a fixed chain of checks before grading and returns the first non-Ok state, so later
    ''' checks are skipped; for example, if the form exists but is not open, isObjectOpened fails
    ''' and the activation, mode, source and structure checks never run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' The application is activated before the database check, so the checks that follow
            ' run against the active Access instance.
            My.Component.ApplicationManager.Activate() 'Lance l'application

            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths) 'Ouvre la base de données
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Both the table and the form must exist before the checks on whether the form is
            ' open, activated and in a valid view are made.
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable) 'La base contient-elle la table attendue ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm) 'La base contient-elle le formulaire attendu ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm) 'Le formulaire est-il ouvert ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm) 'Le formulaire est-il activé ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Checked before the view checks on the form and the table.
            state = My.Component.PreTest.IsInEditMode(False) 'Test s'il y a un enregistrement en cours
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), Microsoft.Office.Interop.Access.AcObjectType.acForm) 'Le formulaire est-il dans la bonne vue ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable) 'La table est-elle dans la bonne vue ?
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'teste si le formulaire possede l'enregistreur associe à la table 
            state = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Checks the form against the table named by Var_Table.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'teste la structure de la table
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_PreTest_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Grades the form into a new Result and returns Ok on every normal path, with the outcome
    ''' carried only in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim myform As Microsoft.Office.Interop.Access.Form = Nothing
        Dim formTools As New MyForm
        ' The caller's Result is replaced at once, so the early A and B returns leave Score at its
        ' default and only set Message.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try

            ' The form is looked up in the Forms collection by name, which in Access lists only
            ' open forms; PreTest's isObjectOpened check comes before this lookup.
            myform = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            ' Response A is chosen only when the label exists and still carries the exact Tag set
            ' in InitComplete; if the label is missing or its Tag differs, grading goes on to the
            ' field checks.
            If formTools.FindControlName(myform, My.Component.Resources.AuResources.GetStringValue("Var_LabelName")) Then

                If (CType(myform.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName")), Microsoft.Office.Interop.Access.Label).Tag = "JALRALOR") Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' A missing Var_FieldName control gives response B straight away, without the control
            ' count being checked.
            If Not (formTools.FindControlName(myform, My.Component.Resources.AuResources.GetStringValue("Var_FieldName"))) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' With the field control present, a form of 13 controls gets response B, while one
                ' of 14 or more goes on to a full score.
                If myform.Controls.Count < 14 Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Score 100 with the well-done message is reached only after neither A nor B was
            ' chosen.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Typed exceptions pass through unchanged; in both catch paths result keeps whatever
            ' Message was set so far.
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_Test_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newException
        Finally
            ' Runs after the early Return statements too, so the form and helper references are
            ' dropped whichever response was chosen.
            myform = Nothing
            formTools = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Cleanup order is: database settings, working file, other files, user settings, files in
    ''' the JALRALOR folders, then final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        ' Any non-Ok state from a step is returned as is, so the steps after it are skipped and
        ' the base TestComplete is not called.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the JALRALOR folders are still
                ' closed; if that closing fails, its state is returned instead of the None state.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                ' Every other non-Ok CommonTasks state is returned as is, without restoring
                ' settings or closing files.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'restauration des paramètres utilisateur et de la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'fermeture des fichiers exceptés ceux présent dans les répertoires JALRALOR
            state = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before the user settings are restored and before the
            ' JALRALOR folder files are closed.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'fermeture des fichiers présent dans les répertoires JALRALOR
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' If closing fails here, finalTasks is not called for the working folder.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'tache finale
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newException.ErrorNumber = enuExceptionNumber.AU1x6402_TestComplete_Error
            Trace.TraceError("Error : " & newException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only after every cleanup step has succeeded; the final state is the one the base
        ' TestComplete returns.
        Return MyBase.TestComplete()
    End Function

End Class
