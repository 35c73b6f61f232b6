' Runs one Access exercise through its lifecycle phases. Each override does its own work and
' defers to the base class only when every check returned Ok. PreInit empties the working folder
' and saves settings into userParameters. Init copies the exercise database there and opens it,
' and InitComplete opens the report in design view and records the table's fields. PreTest checks
' that the document is still testable, Test grades one page-footer text box, and TestComplete
' restores settings and closes files. PreTest reads the field list from InitComplete and
' TestComplete restores what PreInit saved, so that order is required.
Imports Microsoft.Office.Interop
''' <summary>
''' Cette partie contient les variables nécessaires et les méthodes propres à chaque AU
''' </summary>
''' <remarks>
'''    Code max = 74685466
'''          Code max pour preinit = 74685461
'''          Code max pour init = 74685462
'''          Code max pour doaction = 0
'''          Code max pour initcomplete = 74685463
'''          Code max pour pretest = 74685464
'''          Code max pour test = 74685465
'''          Code max pour testaction = 0
'''          Code max pour testcomplete = 74685466
'''          Code max pour close = 0
''' </remarks>
Class AU1x8406
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers stamped on wrapped exceptions, one per phase; each catch-all block uses its
    ''' own phase's value, so a reported number tells which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32
        'Exceptions de la méthode PreInit
        AU1x8406_preinit_error = 74685461 '_032_

        'Exceptions de la méthode Init
        AU1x8406_init_error = 74685462 '_038_

        'Exceptions de la méthode InitComplete
        AU1x8406_initcomplete_error = 74685463 '_043_

        'Exceptions de la méthode PreTest
        AU1x8406_pretest_error = 74685464 ' _047_

        'Exceptions de la méthode Test
        AU1x8406_test_error = 74685465 ' _053_

        'Exceptions de la méthode TestComplete
        AU1x8406_testcomplete_error = 74685466 '_059_
    End Enum

    '************************* VARIABLES *************************

    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Carries the user's application and registry settings between phases: PreInit fills it
    ''' through SaveRegistryValues, SaveParamUser and FinalTasks, and TestComplete hands it back
    ''' through RestoreParamDatabase and RestoreParamUser.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used here to empty the working folder, read a table's field names and look up
    ''' a control by name in a report section.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete with the table's field names;
    ''' PreTest compares the table against it, so running PreTest before InitComplete would compare
    ''' against the empty list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' Backed directly by pioPaths; every phase reads the working folder, the source folder and
    ''' keyed file paths through this property.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return Me.pioPaths
        End Get

        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


    '************************* PreInit *************************
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Opening trace for the phase; every return and rethrow below calls the matching FinTrace
        ' first so start and end entries stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Méthode de base d'initialisation
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' initAU and IsValidApplication gate everything else: a non-Ok state from either
            ' returns before the working folder is touched or any setting is saved.
            ReadyState = My.Component.preInit.initAU(Me.Resources)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If

            'Vérif que l'application soit valide
            ReadyState = My.Component.PreInit.IsValidApplication()

            ' Once both checks pass, the working folder is emptied so Init's copy lands in an
            ' empty folder, then the registry and user settings are stored in userParameters for
            ' TestComplete to put back.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If

            'Suppression du contenu du dossier
            common.emptyTheFolder(Paths.WorkingFolder)

            'Enregistrement des paramètres de la base d'utilisateur
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Common tasks 
            My.Component.PreInit.CommonTasks()

            'Save User Parameters
            My.Component.preInit.SaveParamUser(userParameters)

            'Final tasks 
            My.Component.preInit.FinalTasks(userParameters)
        Catch ex As Common.Exceptions.WindowsApplicationException
            ' A WindowsApplicationException already carries its own number and message, so it is
            ' rethrown with a bare Throw, which keeps its stack trace.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name as message and the original as
            ' inner exception, stamped with the preinit number and logged through Trace.TraceError
            ' before being thrown.
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_preinit_error '_075_

            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base implementation supplies the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

    '************************* Init *************************
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it whichever way Init leaves.
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos

        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Common task
            ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            ' A non-Ok state from the shared init tasks returns before the copy, so no database is
            ' opened in that case.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ReadyState
            End If

            'Ajout de la copy de file name 1
            Dim FolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source folder into the working folder that PreInit emptied.
            FolderInfos.SourceFolder = Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths.WorkingFolder

            ' The resource pair File_SourceName_1 and File_DestinationName_1 gives the file's name
            ' at the source and at the destination; the destination name is also the key later
            ' passed to Paths.Item.
            FileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)

            ' After the copy, the database is opened from the path Paths holds under the
            ' destination key, with Exclusive set to False.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)

            'Ouverture de la base d'utilisateur
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")
            'Final task
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping pattern as PreInit, using the init error number; the Finally block
            ' still runs after the throw.
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_init_error '_039_

            Trace.TraceError("Error : " & exc.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc
        Finally
            FileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    '************************* InitComplete *************************
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ReadyState = My.Component.InitComplete.CommonTasks()

            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If

            ' Ouverture du repport de l'user
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' The report is selected in the database window and opened in design view. Access
            ' lists only open reports in its Reports collection, and Test reads the report's
            ' footer section and controls through that collection, so the report must be open by
            ' then.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

            'Le table va etre utilise dans le Test, donc on recupere la liste des champs au moment de l'init
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'final task
            ReadyState = My.Component.InitComplete.FinalTasks()

            ' initFieldTable has already been replaced by the table's field names (getFields with
            ' paramField.name) before the final tasks run; a non-Ok state from them still skips
            ' the base InitComplete.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            ' VB names are case-insensitive, so AU1x8406_initComplete_error resolves to the enum's
            ' AU1x8406_initcomplete_error member.
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_initComplete_error '_044_

            Trace.TraceError("Error : " & exc.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    '************************* Pretest *************************
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' PreTest is a chain of guards: each check runs only if the one before returned Ok,
            ' and the first non-Ok state is returned unchanged, so later checks and the base
            ' PreTest are skipped.
            ReadyState = My.Component.PreTest.CommonTasks()

            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Brings the Access application forward before the open-database and object checks
            ' run.
            My.Component.applicationManager.Activate()

            'Vérifie que le fichier soit ouvert
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Verifie qu'il existe une table : 
            'Si l'atelier a ete fait d'abord et que l'usr travaille sur cette base : 
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Both the table and the report named in the resources must exist; the table is
            ' checked first, so a missing table is reported even when the report is missing too.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Verifie qu'il existe un rapport : 
            'Si l'atelier a ete fait d'abord et que l'usr travaille sur cette base : 
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Vérifie que l'objet soit OPENED 
            ReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            ' Beyond existing, the report must pass the opened check and then the activated check,
            ' in that order.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Vérifie que l'objet soit ACTIVATED
            ReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The edit-mode check is called with False and gates the two IsValidMode calls that
            ' follow, first for the table and then for the report.
            ReadyState = My.Component.PreTest.IsInEditMode(False)

            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Vérification du rapport
            ReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' The report and table names are passed together; this check runs before the section
            ' count, so a report failing it never reaches the layout checks.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Vérif du nombre de sections dans le formulaire
            ReadyState = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7)
            ' The section count check receives 7; a non-Ok answer stops PreTest before the
            ' footer-section and field checks.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If


            'Vérifie que la section 2 existe :
            ReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acFooter)
            ' acFooter is the report footer section, which in Access is separate from the page
            ' footer section that Test reads.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Passes the field list captured in InitComplete, so the table is checked against the
            ' fields it had when the exercise was set up.
            ReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'final task
            ReadyState = My.Component.PreTest.FinalTasks()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            ' Same wrapping pattern as the other phases, stamped with the pretest number.
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_pretest_error '_048_

            Trace.TraceError("Error : " & exc.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    '************************* Test *************************
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' result is replaced on entry, so nothing from an earlier call carries over; Score is set
        ' only on the full-success path, and each graded failure returns an Ok state with just a
        ' message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Declared before the Try so the Finally can drop the reference on every exit.
        Dim in_secHeader As Microsoft.Office.Interop.Access.Section = Nothing

        Try
            ' Reads the page footer section through the open Reports collection, which is why
            ' InitComplete opened the report; the cast to Report3 gives access to Section. A
            ' footer with no controls returns the Html_Response_SRF message at once.
            in_secHeader = CType(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")), Microsoft.Office.Interop.Access.Report3).Section(Microsoft.Office.Interop.Access.AcSection.acPageFooter)

            'Vérifier si le contrôle existe ou non : 
            If (in_secHeader.Controls.Count = 0) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Each pass asks FindControlName the same question about the resources' control name,
            ' so the result does not depend on i: a false answer returns Html_Response_SRF on the
            ' first pass, and a true one lets the loop run to its end.
            For i As Int32 = 0 To in_secHeader.Controls.Count - 1
                If (common.FindControlName(in_secHeader, My.Component.Resources.AuResources.GetStringValue("Var_ControlName")) = False) Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The named control must be a TextBox; for example, a label given that name returns
            ' Html_Response_B.
            If (TypeOf (in_secHeader.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName"))) Is Microsoft.Office.Interop.Access.TextBox = False) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ControlSource is lowercased before comparing, so =Date() and =DATE$() both pass,
            ' while =Now() or a plain field name returns Html_Response_C. The match is exact, so =
            ' Date() with a space also fails.
            If (CType(in_secHeader.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> "=date()") And (CType(in_secHeader.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> "=date$()") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all three checks pass: full score of 100 with the well-done
            ' message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            ' Same wrapping pattern as the other phases, stamped with the test number; the Finally
            ' block still clears the section reference.
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_test_error '_054_

            Trace.TraceError("Error : " & exc.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        Finally
            in_secHeader = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Every graded outcome comes back as Ok; only exceptions report that the test itself could
        ' not run.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    '************************* TestComplete *************************
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'Vérifie que le fichier soit ouvert
            ReadyState = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from the common tasks ends the phase without restoring any setting.
            ' When that state is None, the working folder's files are still closed first, and a
            ' failed close is returned in place of the original state.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If (closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Otherwise the original non-Ok state from the common tasks is returned.
                Return ReadyState
            End If
            'Restaurer les parametres de la base 
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Close the Database file 
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'Close other files (not the database )
            ReadyState = My.Component.TestComplete.CloseOtherFiles()

            ' RestoreParamDatabase runs while the working database is still open, before
            ' CloseWorkingFile; a non-Ok result from closing the other files stops the phase here
            ' and skips RestoreParamUser.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            'Restore the default user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Close all the files in the Working folder
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            ' If the working folder's files cannot all be closed, finalTasks on that folder is
            ' skipped and the failing state is returned.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            'Final Task
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            ' Same wrapping pattern as the other phases, stamped with the testcomplete number.
            exc.ErrorNumber = enuExceptionNumber.AU1x8406_testcomplete_error '_060_

            Trace.TraceError("Error : " & exc.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after every step above returned Ok; the base implementation gives the final
        ' state.
        Return MyBase.TestComplete()
    End Function

End Class
