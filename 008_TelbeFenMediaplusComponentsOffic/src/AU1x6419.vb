' Runs one Microsoft Access exercise as a series of lifecycle steps: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit checks the application, empties the working folder and
' saves database and user settings into userParams. Init copies the exercise database into that
' folder and opens it, and InitComplete opens the report in design view and records the table's
' field names in initFieldTable. PreTest rechecks the database, table, report, group header and
' its two controls before Test compares the text box and label formatting. TestComplete restores
' what PreInit saved and closes files in the working folder. The steps depend on this order,
' because later ones read the state that earlier ones store in userParams and initFieldTable.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports MsAccess = Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Class AU1x6419
    Inherits AssignedUnitModel

    'Description de l'AU:
    'AU1x6419 : Entrainement pour faire une section detail

    Dim userParams As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Used by PreInit to empty the working folder and by InitComplete to read the table's field
    ''' list.
    ''' </summary>
    Dim commonHelper As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
    Dim dialogBoxHelper As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' InitComplete replaces this with the field list of the Var_Table table, and PreTest passes it
    ''' to FieldTableOK. If InitComplete has not run, PreTest compares against the instance created
    ''' here.
    ''' </summary>
    Dim initFieldTable As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths field to Component.Paths. The working folder, the source folder
    ''' and the copied database path (key File_DestinationName_1) are all read through this
    ''' property, and the cast fails if pioPaths holds another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Methods"

    ''' <summary>
    ''' Each value is written to the wrapped exception's ErrorNumber, one per lifecycle phase, so a
    ''' logged failure shows which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x6419_PreInit_Error = 44507165
        AU1x6419_Init_Error = 44507166
        AU1x6419_InitComplete_Error = 44507167
        AU1x6419_PreTest_Error = 44507168
        AU1x6419_Test_Error = 44507169
        AU1x6419_TestComplete_Error = 44507170

    End Enum

#Region "PreInit"

    ''' <summary>
    ''' Each check that returns a state other than Ok stops the method, and that state is returned
    ''' unchanged. Later steps that change the machine, such as emptying the folder and saving
    ''' settings, run only after initAU and IsValidApplication both succeed. Database settings are
    ''' saved before CommonTasks and user settings after it, both into userParams.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim myReadyState As AssignedUnit.ReadyState

            'Initialisation de l'AU
            myReadyState = My.Component.PreInit.initAU(Resources)

            ' The end trace is written before every early return so that each DebutTrace has a
            ' matching FinTrace.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Controle de validité du logiciel
            myReadyState = My.Component.PreInit.IsValidApplication

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Vider le dossier C:\!JALRALOR\
            commonHelper.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des paramètres de la BDD
            My.Component.PreInit.SaveRegistryValues(userParams)

            'Taches lours communes aux 2 access
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des paramètres de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)


            'Taches finales
            My.Component.PreInit.FinalTasks(userParams)


        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw,
            ' which keeps their stack trace and their own ErrorNumber. Only the trace is closed
            ' here.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this phase's error number, logged, and thrown.
            ' Callers therefore only receive WindowsApplicationException from this method.
            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_PreInit_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw pioEx

        End Try

        ' On success the returned state comes from the base implementation, not from the local
        ' myReadyState.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Indique à IEVA que l'action PreInit est réussie.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the file named by the File_SourceName_1 resource from the source folder into the
    ''' working folder, saving it under the File_DestinationName_1 resource name. It then opens the
    ''' copy as the current Access database. PreTest and TestComplete later find the same copy
    ''' through Paths.Item("File_DestinationName_1").
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' These are declared outside the Try block so that Finally can clear them whether the copy
        ' succeeds or fails.
        Dim piohfichierinfo As FileInfos
        Dim piohfoldersinfos As FolderInfos

        Try

            Dim myReadyState As AssignedUnit.ReadyState

            'Tâches lourdes communes aux AU
            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' A non-Ok state from CommonTasks returns before anything is copied or opened.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            'Copie des data files
            piohfoldersinfos = New FolderInfos
            piohfoldersinfos.SourceFolder = Paths.SourceFilePath
            piohfoldersinfos.DestinationFolder = Paths.WorkingFolder

            piohfichierinfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file entry is added, so this copy moves just the exercise database into the
            ' working folder.
            piohfoldersinfos.FileInfosList.Add(piohfichierinfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(piohfoldersinfos, False)

            'Ouverture du fichier Jalralor.mdb
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            'Tâches finales communes aux AU
            My.Component.Init.FinalTasks()


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_Init_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw pioEx

        Finally
            ' Both references are dropped on every path; nothing after the copy needs them.
            piohfichierinfo = Nothing
            piohfoldersinfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function


#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Selects the report named by Var_Report and opens it in design view. It then records the
    ''' current field names of the Var_Table table so that PreTest can compare the table against
    ''' them through FieldTableOK.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim myReadyState As AssignedUnit.ReadyState


            'Tâches lourdes communes aux AU
            myReadyState = My.Component.InitComplete.CommonTasks()

            ' If CommonTasks fails, the report is not opened and initFieldTable keeps its earlier
            ' contents.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

            ' In the Access DoCmd API, passing True as the last argument selects the report in the
            ' navigation pane. It is selected there before being opened in design view.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)

            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)

            'Creation de la liste des champs de la table
            initFieldTable = commonHelper.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Tâches lourdes communes aux AU
            myReadyState = My.Component.InitComplete.FinalTasks()

            ' FinalTasks runs only after the field list has been captured. A non-Ok result here
            ' skips the base InitComplete.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_InitComplete_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw pioEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok, so Test runs only
    ''' when everything checked here is in place. The chain checks that the database is open, the
    ''' table and report exist, and the report is open and active. It then checks the edit mode,
    ''' that the table and report are in a valid mode, that the report's source is the table, that
    ''' the group level 1 header exists with its text box and label, and that the table's fields
    ''' match initFieldTable.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim myReadyState As AssignedUnit.ReadyState

            'Tâches lourdes communes aux AU
            myReadyState = My.Component.PreTest.CommonTasks()

            ' Activation and the object checks run only after CommonTasks has succeeded.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            My.Component.ApplicationManager.Activate()

            'Teste si la base est ouverte
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si la table exite
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si le report existe
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si le report est ouvert
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si le report est activé
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste le mode d'édition
            myReadyState = My.Component.PreTest.IsInEditMode(False)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si la table est dans un mode valide
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si le report est dans un mode valide
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Teste si la source du report est la table
            myReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si la section d'en-tête de groupe est créée
            myReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header)

            ' Test reads the acGroupLevel1Header section directly, so checking for it here keeps
            ' Test from failing on a missing section.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si la zone de texte existe
            myReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_FieldName"), MsAccess.AcControlType.acTextBox)

            ' The text box is looked up by the Var_FieldName name and the label by
            ' Var_ControlName. Test uses the same two names.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'teste si l'étiquette existe
            myReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), MsAccess.AcControlType.acLabel)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' initFieldTable was filled in InitComplete. If that phase did not run, this compares
            ' the table against the instance created with the field.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Even after every check passes, a non-Ok result from FinalTasks is returned in place
            ' of the base PreTest state.
            myReadyState = My.Component.PreTest.FinalTasks()

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_PreTest_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw pioEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function


#End Region

#Region "Test"

    ''' <summary>
    ''' Sets Score to 100 only when the text box and label in the report's group level 1 header
    ''' share both FontSize and TextAlign. For example, a text box at size 11 and a label at size 10
    ''' sets the Html_Response_A message and leaves Score as the new Result holds it. Both at size
    ''' 11 with the same alignment sets the HtmlWellDone message and a Score of 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The Access object references are declared before Try so that Finally can release them on
        ' every exit path.
        Dim lbl As MsAccess.Label = Nothing
        Dim rpt As MsAccess.Report = Nothing
        Dim act As MsAccess.Section = Nothing
        Dim txb As MsAccess.TextBox = Nothing

        ' A new Result is assigned to the ByRef argument before anything can fail, so the caller
        ' never keeps a Result from an earlier call.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The report is found by name in the open Reports collection. PreTest checked that it
            ' is open, and this lookup raises if it has since been closed.
            rpt = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))

            act = rpt.Section(MsAccess.AcSection.acGroupLevel1Header)
            ' Controls are looked up by name within the header section. If either control has been
            ' removed since PreTest ran, the lookup raises, and the error surfaces as the Test
            ' error.
            txb = act.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldName"))

            lbl = act.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName"))

            ' Or evaluates both comparisons, and a difference in either property counts as a wrong
            ' answer.
            If txb.FontSize <> lbl.FontSize Or txb.TextAlign <> lbl.TextAlign Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' The ready state is Ok even for a wrong answer, because it only says the test
                ' ran. The outcome is carried in result.Message and result.Score.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_Test_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw pioEx

        Finally
            ' The Access object references are cleared on success, on a wrong answer and on
            ' failure alike.
            rpt = Nothing
            act = Nothing
            txb = Nothing
            lbl = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Undoes the setup in a fixed order. It restores database settings, closes the working file
    ''' and then any other files, restores user settings, closes the files in the working folder,
    ''' and finally runs finalTasks on that folder. Each step that returns a ready state stops the
    ''' method on the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.TestComplete.CommonTasks()

            ' When CommonTasks is not Ok, nothing saved in userParams is restored before
            ' returning.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from CommonTasks still closes the files in the working folder. Any
                ' other non-Ok state is returned without closing them.
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeReadyState As AssignedUnit.ReadyState

                    closeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    ' If closing those files also fails, its state is returned instead of the None
                    ' state from CommonTasks.
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState

            End If

            'Restauration des paramètres de la BDD
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            'fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'Fermer les fichiers non fermés
            myReadyState = My.Component.TestComplete.CloseOtherFiles()

            ' User settings are restored only after the other open files have been closed
            ' successfully.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParams)

            'Fermer les fichiers contenus dans le dossier de travail
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            ' The working folder's files must close successfully before finalTasks runs on that
            ' folder.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Vider le dossier C:\!JALRALOR\
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim pioEx As WindowsApplicationException

            pioEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            pioEx.ErrorNumber = enuExceptionNumber.AU1x6419_TestComplete_Error

            Trace.TraceError("Error : " & pioEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw pioEx

        End Try

        ' On success the returned state comes from the base TestComplete, as in the other phases.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
