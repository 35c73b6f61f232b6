' Runs one assigned-unit exercise on an Access database, split into phase overrides that share
' state through the class fields. PreInit saves user parameters and prepares the environment. Init
' copies two resource files into the working folder and opens the first copy as the current
' database. InitComplete opens the form in design view and records the table's field names.
' PreTest checks the user's work against that snapshot, and TestComplete restores the saved
' parameters and closes files. Each phase returns the first ReadyState that is not Ok, wraps
' unexpected exceptions with its own error number, and otherwise returns the base class result.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access

Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Holds the state that links the phases: parameters saved in PreInit are restored in TestComplete,
''' and field names captured in InitComplete are compared in PreTest.
''' </summary>
Friend Class AU1x6422
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase's generic Catch stamps its own number on the WindowsApplicationException it
    ''' throws, so a caller can tell which phase failed from ErrorNumber alone.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6422_PreInit_Error = &H224AE1  '  2247393
        AU1x6422_Init_Error = &H224AE2  '  2247394
        AU1x6422_InitComplete_Error = &H224AE3  '  2247395
        AU1x6422_PreTest_Error = &H224AE4  '   2247396
        AU1x6422_Test_Error = &H224AE5  '  2247397
        AU1x6422_TestComplete_Error = &H224AE6  '   2247398
    End Enum

    '***  Methods Public
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' The same instance goes to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit, and
    ''' to RestoreParamDatabase and RestoreParamUser in TestComplete, so it must live on the object
    ''' between those phases.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder in PreInit and to read the table's field
    ''' names in InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' InitComplete replaces this with the field names read from Var_Table, and PreTest passes it
    ''' to FieldTableOK; if PreTest ran without InitComplete it would compare against the instance
    ''' created here.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString


    '***  Methods Protected

    Protected Overloads Property Paths() As Component.Paths
        Get
            ' Views the base field pioPaths as Component.Paths; CType throws InvalidCastException
            ' if the field holds an incompatible type, and inside a phase that would be wrapped as
            ' a phase error.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            ' Writes straight through to the base field, so the value set here is the one every
            ' phase reads.
            pioPaths = value
        End Set
    End Property

    '***  Phases

    Public Overrides Function PreInit() As ReadyState

        ' Every exit path below, including early returns and both Catch blocks, calls FinTrace
        ' exactly once, keeping the start and end traces paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '***  Initialisation des resources composant

            Dim state As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A failed resource load stops the phase at once and returns that state, and the base
            ' PreInit is not called.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The result of initAU is overwritten here; it was only needed for the check above.
            state = My.Component.PreInit.IsValidApplication()
            'checker l'envronnement logiciel:
            ' Office 2013, ACCESS 2013
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'vider Dossier de travail des resources
            common.emptyTheFolder(Paths.WorkingFolder)

            ' The working folder has already been emptied, so files Init copies later do not mix
            ' with leftovers from an earlier run; the parameters are saved before CommonTasks and
            ' FinalTasks run.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParameters)

            ' FinalTasks receives the same userParameters filled by the two save calls above.
            My.Component.PreInit.FinalTasks(userParameters)


        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, keeping its original
            ' ErrorNumber instead of the PreInit one.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim exp As WindowsApplicationException
            ' Any other exception becomes the inner exception, so the original stack trace
            ' survives in the wrapper.
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x6422_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (exp)

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when no check failed and nothing threw; the phase result is then the base
        ' PreInit result.
        Return MyBase.PreInit()


    End Function


    ''' <summary>
    ''' Copies two files named in the resources from the source folder to the working folder and
    ''' opens the first copy in Access.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear them on every exit.
        Dim myFileInfos As FileInfos
        Dim myFolderInfos As FolderInfos

        Try

            '***  Initialisation des resources composant

            Dim state As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Resources are passed in explicitly here, unlike in the later phases, whose
            ' CommonTasks take no arguments.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            myFolderInfos = New FolderInfos()
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Source and destination are set once on the folder pair, and each FileInfos entry
            ' below only names the files inside them.
            myFolderInfos.DestinationFolder = Paths.WorkingFolder

            'fichier a copier
            myFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Each entry pairs a source file name with its destination name, both read from the
            ' resources; two entries are added in total.
            myFolderInfos.FileInfosList.Add(myFileInfos)

            'fichier a copier
            myFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_2"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_2"))
            myFolderInfos.FileInfosList.Add(myFileInfos)

            ' One call hands over the folder pair with both file entries.
            FileSystem.FileCopy(myFolderInfos, False)

            ' Opens the file stored in Paths under the same key as the first destination name; the
            ' False argument is Exclusive, so Access opens the database in shared mode.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            My.Component.Init.FinalTasks()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x6422_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (exp)

        Finally
            ' Runs after success, an early return or an exception alike.
            myFileInfos = Nothing
            myFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Puts the form named Var_Form in design view and records the field names of the Var_Table
    ''' table for the later comparison in PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '***  Used to select one or more object into a module,
            '***  select the required module and select all object (true) into current database

            Dim state As ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' The final True selects the form in the database window rather than in an open view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)

            '***  Used to open a form in design view or form view
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            ' This snapshot is taken before the user edits anything; PreTest's FieldTableOK
            ' compares the table with it, so it must run before PreTest.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' FinalTasks runs only after the form has been opened and the fields recorded.
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exp As WindowsApplicationException
            ' The message matches Init's, so the InitComplete error number is what tells the two
            ' phases apart.
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x6422_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (exp)

        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok: database open,
    ''' table and form present, form opened and active, no pending edit, both objects in design
    ''' view, form source, detail section, then the table's fields.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")


        Try

            '***  Initialisation of value

            Dim state As ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '***  Used to activate Oaccess object
            My.Component.ApplicationManager.Activate()

            '***  Used to check if the database is open
            state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Both the path and the Paths object are passed, so the check uses the same location
            ' Init opened.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'test if the object table  exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            ' The table is checked before the form, so a missing table is reported even if the
            ' form is missing too.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'test if the object form exists
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'test if the object form is opened 
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' Checking that the form is opened only makes sense once it is known to exist, which
            ' the previous check proves.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            'test if the object form is activated
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            'Check if database is not in edit mode 
            state = My.Component.PreTest.IsInEditMode(False)
            ' False is passed as the expected edit state; a database still in edit mode stops the
            ' chain here.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Check each object is in design view mode
            '***  Table
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '***  Form
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' The table and form are checked separately, so the state returned names whichever
            ' object is in the wrong view first.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            '*** check if the Form is validated

            state = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Takes both the form and the table names, checking the form against the table it
            ' should be based on.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '*** Check if an object form exits in Access
            '*** section within a form

            state = My.Component.PreTest.isSectionFormExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcSection.acDetail)
            ' Only the detail section, AcSection.acDetail, is required to exist.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            '*** comparaison entre les champs/colones de la table et de meme form

            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with the names captured in InitComplete,
            ' catching columns added, removed or renamed since then.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x6422_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (exp)

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    ''' <summary>
    ''' Restores what PreInit saved and closes the opened files, with a separate path when
    ''' CommonTasks reports None.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim state As ReadyState = My.Component.TestComplete.CommonTasks()
            ' Ok falls through to the full cleanup after the Select; None only closes files in the
            ' working folder; any other state returns at once.
            Select Case state.ReadyState
                Case ReadyState.EnuReadyState.Ok
                Case ReadyState.EnuReadyState.None
                    ' If closing fails, the close failure is returned in place of the None state.
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    ' The None state, not Ok, is returned, so the base TestComplete is skipped on
                    ' this path.
                    Return state
                Case Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return state
            End Select

            ' The database parameters are restored while the working database is still open,
            ' before CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Other open files are closed only after the working file has been handled.
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' User parameters are restored only after every database file is closed.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '***  Closing files
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' This final close clears the working folder of open files so finalTasks can act on
            ' its contents.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '***  Delete the files of the folder "working"
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exp As WindowsApplicationException
            exp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exp.ErrorNumber = enuExceptionNumber.AU1x6422_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (exp)

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when CommonTasks returned Ok and every cleanup step succeeded.
        Return MyBase.TestComplete()

    End Function

End Class
