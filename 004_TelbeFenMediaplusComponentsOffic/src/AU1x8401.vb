' Prepares an Access database, grades how a form's text box is bound, and cleans up, across the
' assigned-unit phases: PreInit empties the working folder and saves settings, Init copies and
' opens the database, InitComplete opens the form in design view and records the table's field
' names, PreTest checks the database, form and table in order, Test grades the text box, and
' TestComplete restores settings and closes files. userParams carries settings from PreInit to
' TestComplete, and initFieldTable carries field names from InitComplete to PreTest, so one
' instance must run the phases in that order. Each phase returns the first non-Ok ReadyState it
' gets.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Each override has the same shape: trace start, a Try whose non-Ok results end the trace and
''' return early, catch blocks that end the trace and rethrow, and the base phase's result when
''' everything passed. Test is the one phase that does not call its base version.
''' </summary>
Friend Class AU1x8401
    Inherits AssignedUnitModel

#Region "Attributs & Enumerations"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, so a logged error shows which phase
    ''' failed. Exceptions that are already WindowsApplicationException keep their own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8401_preinit_error = 74685431
        AU1x8401_init_error = 74685432
        AU1x8401_initcomplete_error = 74685433
        AU1x8401_pretest_error = 74685434
        AU1x8401_test_error = 74685435
        AU1x8401_testcomplete_error = 74685436
    End Enum

    ''' <summary>
    ''' Passed to the save calls in PreInit and to the restore calls in TestComplete, so both phases
    ''' must run on the same instance for the saved values to come back.
    ''' </summary>
    Dim userParams As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Field names of the table, filled in InitComplete and compared by FieldTableOK in PreTest;
    ''' until InitComplete runs it holds the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            'Guid de l'unité assignée
            Dim auGuid As System.Guid
            Return auGuid
        End Get
    End Property

    ''' <summary>
    ''' Gives the base pioPaths the Component.Paths type. CType throws InvalidCastException if the
    ''' base value is some other type, and the phase catch blocks then wrap that exception.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes ajoutées"

#End Region

#Region "Méthodes redéfinies"

    ''' <summary>
    ''' A non-Ok state from initAU or IsValidApplication returns at once, before the working folder
    ''' is emptied or any setting is saved, and MyBase.PreInit is not called. The save, common and
    ''' final steps after that give no state back, so only an exception can stop them.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' DebutTrace runs before the Try, so an exception it raises is not wrapped; every exit
        ' inside the Try calls FinTrace before leaving.
        Try

            'Execute un script de pre-initialisation
            Dim oReadyState As AssignedUnit.ReadyState

            'Pre init des ressources
            oReadyState = My.Component.PreInit.initAU(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'vérification de la présence de Microsoft ACCESS sur le poste
            oReadyState = My.Component.PreInit.IsValidApplication
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'EmptyFolder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Saves values into the registry
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Execute task common to all assigned units
            My.Component.PreInit.CommonTasks()

            'Saves values of the user parameters
            My.Component.PreInit.SaveParamUser(userParams)

            'Execute task common to all assigned units
            My.Component.PreInit.FinalTasks(userParams)

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw without an argument keeps the original stack trace and error number; only the
            ' trace end is added.
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            ' Any other exception is wrapped with the original as inner exception, logged, and
            ' rethrown, so callers get a WindowsApplicationException for any failure inside the
            ' Try.
            we.ErrorNumber = enuExceptionNumber.AU1x8401_preinit_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step passed; the base class's ReadyState becomes this phase's
        ' result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Runs the common init tasks, then copies the source database into the working folder and
    ''' opens the copy in Access. The copy must come first, because OpenCurrentDatabase opens the
    ''' path that the copy writes to.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit, including the
        ' early return and the rethrows.
        Dim myFileInfos As FileInfos

        Try

            'Exécute un script d'initialisation 
            Dim oReadyState As AssignedUnit.ReadyState

            'Execute task common to all assigned units
            oReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state here returns before anything is copied, so the database is neither
            ' copied nor opened.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return oReadyState
            End If

            ' The copy goes from Paths.SourceFilePath to Paths.WorkingFolder, using the file names
            ' read from the File_SourceName_1 and File_DestinationName_1 resources; PreInit
            ' emptied that folder earlier.
            Dim myFolderInfos As New FolderInfos
            myFolderInfos.SourceFolder = Paths.SourceFilePath
            myFolderInfos.DestinationFolder = Paths.WorkingFolder
            myFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            'open working file
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            'Execute task common to all assigned units
            My.Component.Init.FinalTasks()

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            we.ErrorNumber = enuExceptionNumber.AU1x8401_init_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we
        Finally
            ' Clears only the local reference; this runs whether Init returns, throws or
            ' completes.
            myFileInfos = Nothing
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Opens the form in design view and then records the table's field names in initFieldTable.
    ''' PreTest compares the table against this list, so this phase must run before PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Execute un script d'initialisation complémentaire
            Dim oReadyState As AssignedUnit.ReadyState

            'Execute task common to all assigned units
            oReadyState = My.Component.InitComplete.CommonTasks()
            ' Returning here leaves the form closed, so the open and activation checks in PreTest
            ' would then fail.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

            'MSAcc - Ouvrir le formulaire vierge en mode création
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            ' The form named by the Var_Form resource is selected in the database window (third
            ' argument True) and then opened in acDesign view.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            ''RECUP OBJET FORM
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Execute task common to all assigned units
            oReadyState = My.Component.InitComplete.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            we.ErrorNumber = enuExceptionNumber.AU1x8401_initcomplete_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first non-Ok state, returning it without
    ''' calling the base PreTest. Later checks rely on earlier ones: the form's mode is tested only
    ''' after the form is known to exist, be open and be active.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Execute un script de pre-test
            Dim oReadyState As AssignedUnit.ReadyState

            'Execute task common to all assigned units
            oReadyState = My.Component.PreTest.CommonTasks()
            ' The common tasks must pass before Activate and any database check run.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Adds "focus changed" evenement-catcher for ACCESS
            My.Component.ApplicationManager.Activate()

            'test, si la base de données est ouverte
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' The database test uses the File_DestinationName_1 path, the copy that Init opened.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' test Table
            oReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' test Form
            oReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'test, si la Form est ouverte
            oReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' Existence, then open, then activation are checked, so each failure state reports the
            ' first missing condition.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'test, si la Form est activée
            oReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)

            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'TEST DU MODE CREATION FORMULAIRES
            oReadyState = My.Component.PreTest.IsInEditMode(False)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'TEST DU MODE Formulaire
            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            ' The same IsValidMode call is made for the form and then for the table, differing
            ' only in object name and AcObjectType.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'TEST DU MODE Table
            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test de l'existence de la source
            oReadyState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Test de l'état source
            oReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' This is the last object check before the final common tasks; it compares the table
            ' against the list built in InitComplete.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Execute task common to all assigned units
            oReadyState = My.Component.PreTest.FinalTasks()
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            we.ErrorNumber = enuExceptionNumber.AU1x8401_pretest_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the form: the text box named by Var_FieldName must exist and be bound to the field of
    ''' the same name. A missing or wrongly bound text box still returns Ok, with the outcome
    ''' carried only in result.Message and result.Score; only exceptions end this phase in error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oAppmanager As Microsoft.Office.Interop.Access.Form = Nothing
        Dim formHelper As New Tools.MyForm

        'Initializes output objects
        result = New AssignedUnit.Result
        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result was replaced before the Try, so the caller gets a new Result even if the lookup
        ' below throws. Access's Forms collection holds only open forms, so a closed form makes
        ' Item throw, and that is wrapped with the test error number.
        Try

            'find the 'form' Object
            oAppmanager = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))

            'Verify if text box control exist
            If Not (formHelper.FindControlNameType(oAppmanager, My.Component.Resources.AuResources.GetStringValue("Var_FieldName"), AcControlType.acTextBox)) Then
                ' No text box with that name: the Html_Response_SRF message is set, and Score is
                ' left as the new Result set it.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                ' test controlSource property
            ElseIf CType(CType(oAppmanager, Microsoft.Office.Interop.Access._Form3).Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldName")), Microsoft.Office.Interop.Access._Textbox).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_FieldName").ToLower Then
                ' The text box exists, but its ControlSource differs from the field name. The
                ' comparison ignores case: ControlSource "City" matches a Var_FieldName of "city",
                ' but "Town" or an empty ControlSource gives Html_Response_B. The casts to _Form3
                ' and _Textbox hold because the first branch confirmed a text box with that name.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'CONFIGURATION MODULE
                result.Score = 100
                ' Only this branch sets Score, to 100; the two failure branches leave it as
                ' constructed.
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            we.ErrorNumber = enuExceptionNumber.AU1x8401_test_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw we
        Finally
            ' The Finally also runs on the early returns above, dropping the references to the
            ' Access form and the helper.
            oAppmanager = Nothing
            formHelper = Nothing
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Reached only through the success branch; the base Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When the common tasks return Ok, the steps run in this order: restore the database
    ''' parameters, close the working file and other files, restore the user parameters, close the
    ''' working folder's files, run finalTasks, and return the base result. The userParams restored
    ''' here are the ones saved in PreInit.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'Trace.Debug
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Execute un script de test complete
            Dim oReadyState As AssignedUnit.ReadyState

            'Execute task common to all assigned units
            oReadyState = My.Component.TestComplete.CommonTasks()

            ' Inside this branch the folder close depends on EnuReadyState.None, and its own
            ' result matters only when it is not Ok.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On Ko, only the working folder's files are closed, and the Ko state
                ' is returned. The parameter restores and the call to MyBase.TestComplete are
                ' skipped. Any other non-Ok state returns without closing anything.
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'CloseAllFilesInJalralorFolders
                    Dim oCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' Only a failed close replaces the Ko state as the return value.
                    If oCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            Else

                'RESTORES PARAMETER DATABASE
                My.Component.TestComplete.RestoreParamDatabase(userParams)

                'Close working file
                My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
                'close all opened files
                oReadyState = My.Component.TestComplete.CloseOtherFiles
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    ' Returning here skips RestoreParamUser and the working-folder close, so the
                    ' user parameters saved in PreInit are not restored.
                    Return oReadyState
                End If

                'RESTORES PARAM USER
                My.Component.TestComplete.RestoreParamUser(userParams)

                'CloseAllFilesInJalralorFolders
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                ' The folder close comes after RestoreParamUser; a failure here returns before
                ' finalTasks and the base TestComplete.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                'Execute task common to all assigned units
                My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

            End If

        Catch we As WindowsApplicationException
            'lève une WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            'Lève une WindowsApplicationException
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            we.ErrorNumber = enuExceptionNumber.AU1x8401_testcomplete_error
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we
        End Try

        'Trace.Debug
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only after every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
