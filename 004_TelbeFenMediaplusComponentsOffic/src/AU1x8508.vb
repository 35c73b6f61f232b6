' Grades an Access exercise in which the user builds a label report. The plugin base calls
' PreInit, Init, InitComplete, PreTest, Test and TestComplete on this unit. Each phase hands its
' common steps to My.Component helpers and returns early with any ReadyState that is not Ok.
' PreInit saves settings into userParameters, and TestComplete restores them. Init copies the
' exercise database into the working folder and opens the copy, and InitComplete captures the
' client table's field names for PreTest. Test inspects the report and writes feedback into
' result.
Option Explicit On
Option Strict On

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component

Imports Microsoft.Office.Interop.Access


''' <summary>
''' The overrides run as plugin phases. Every phase except Test returns the base implementation's
''' result once its own steps have all passed.
''' </summary>
Friend Class AU1x8508

    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit passes this instance to the saving helpers and TestComplete passes it to the
    ''' restoring helpers, so it carries the saved settings from the first phase to the last.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the client table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' InitComplete replaces this with the client table's field names, and PreTest hands it to
    ''' FieldTableOK. Until InitComplete runs, it holds only the instance created here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
#Region " Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives a typed view of pioPaths. CType is a checked conversion, so reading the property
    ''' throws InvalidCastException if pioPaths holds an object that is not a Paths.
    ''' </summary>
    Protected Property Paths As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region " Overridable Functions "

    ''' <summary>
    ''' Prepares the environment before the copy is made. It loads the unit's resources and checks
    ''' the application the user chose. It then empties the working folder and saves registry
    ''' values, Access settings and user parameters, ending with the final tasks.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Each DebutTrace has a matching FinTrace on every exit path: early return, rethrow and
        ' normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim o_Ready As ReadyState

            ' Appel la fonction d'initialisation global
            o_Ready = My.Component.PreInit.initAU(Me.Resources)
            ' A non-Ok state goes back to the caller unchanged, so the caller sees why the phase
            ' stopped.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return o_Ready
            End If

            ' Vérifie si le fichier correspond au fichier choisi par l'utiliateur.
            o_Ready = My.Component.PreInit.IsValidApplication()
            ' The working folder is emptied and settings are saved only after both checks are Ok,
            ' so a rejected application leaves them untouched.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return o_Ready
            End If
            'on vide le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)
            ' Sauvegarde les paramètres de la base de registre.
            Call My.Component.PreInit.SaveRegistryValues(userParameters)

            'Sauvegarde les parametres pour les fichiers Access
            Call My.Component.PreInit.CommonTasks()
            'on sauvegarde les parametres utilisateur
            Call My.Component.PreInit.SaveParamUser(userParameters)

            'Sauvegarde les parametres pour le fichier Access
            Call My.Component.PreInit.FinalTasks(userParameters)

        Catch Err As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown as they are,
            ' keeping their own error number and stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Err As Exception
            ' Any other exception is wrapped, keeping the original as inner exception, so callers
            ' only ever receive WindowsApplicationException from this phase.
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Err)
            ' The phase-specific number lets the log show which lifecycle phase failed.
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_preinit_error, Integer)
            Trace.TraceError("Error : " + winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded, so the base PreInit runs last.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Runs the common init tasks, then copies the source database into the working folder and
    ''' opens the copy in Access. All later checks and grading work on that working copy, never on
    ''' the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim aFileInfos As FileInfos

        Try

            Dim o_Ready As ReadyState

            'Appelle la fonction d'initialisation
            o_Ready = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return o_Ready
            End If

            ' The copy goes from the source path into the working folder that PreInit emptied.
            Dim aFolderInfos As New FolderInfos
            aFolderInfos.SourceFolder = Paths.SourceFilePath
            aFolderInfos.DestinationFolder = Paths.WorkingFolder

            ' Both the source and destination file names come from the unit's resources. The
            ' destination key is the same one later used with Paths.Item to locate the copy.
            aFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            aFolderInfos.FileInfosList.Add(aFileInfos)
            ' The copy must be finished before the next step opens the destination file from the
            ' working folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(aFolderInfos, False)

            '-- Appeller la fonction d'initialisation suivant l'aplication -------------------------------------------------------------
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' Runs after the database is open, so the final init tasks act on the working copy.
            Call My.Component.Init.FinalTasks()

        Catch Err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Err As Exception
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Err)
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_init_error, Integer)
            Trace.TraceError("Error : " + winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw winApp
        Finally
            ' The Finally clears the file info on every exit, including the early return and both
            ' rethrows.
            aFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Selects the configured table in Access and records the client table's field names. It wraps
    ''' the step between the common and final InitComplete tasks, either of which can stop the
    ''' phase.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Dim o_Ready As ReadyState

            o_Ready = My.Component.InitComplete.CommonTasks()
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return o_Ready
            End If

            ' -- on sélectionne la table utilisée -------------------------------------------------------------------

            Call My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)
            ' The list stored here is what PreTest later passes to FieldTableOK. The table
            ' selected on the line above comes from var_TableSelected, which is a separate
            ' resource from the client table name read here.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)

            o_Ready = My.Component.InitComplete.FinalTasks()
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return o_Ready
            End If

        Catch Err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch Err As Exception
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Err)
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_initcomplete_error, Integer)
            Trace.TraceError("Error : " + winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Runs checks in a fixed order before grading. It first runs the common checks and activates
    ''' Access. It then checks that the opened database is the working copy, that the client table
    ''' exists, the edit mode, that the table is being viewed, the required fields and the two
    ''' report names. The first non-Ok result is returned.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim o_Ready As ReadyState

            'Appelle les fonctions par défaut commune pour toutes les applications(par exemple "Vérifie que Access n'est pas en mode pas-d'enregistrement")
            o_Ready = My.Component.PreTest.CommonTasks()
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' Access is activated before the database-specific checks query it.
            My.Component.ApplicationManager.Activate()

            'Vérifie que le fichier initial est bien le fichier ouvert
            o_Ready = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Verifies that the database open in Access is the copy Init opened, located through
            ' the same File_DestinationName_1 key.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' Appelle les fonctions par défaut pour une application Access

            '-- Vérifie que la table existe -----------------------------------------------------------------------------------------------
            o_Ready = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            ' The same client table name is used by the existence, view mode and field checks that
            ' follow, and again in Test for the record source.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' -- on vérifie que Access n'est pas en mode Conception -------------------------------------------------------------------
            o_Ready = My.Component.PreTest.IsInEditMode(False)
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' --- on vérifie que Access est entrain de visualiser le document -------------------------------------------------
            o_Ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), AcObjectType.acTable)
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' --- on vérifie que les champs obligatoires sont présents------------------------------------------------------------------
            o_Ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)
            ' Compares the table against the field list captured in InitComplete.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            ' -- Vérification du nom des étiquettes ---------------------------------------------------------------------------------------------------------------------------
            o_Ready = My.Component.PreTest.isLabelReportOK(My.Component.Resources.AuResources.GetStringValue("var_reportLabel1_Name"), My.Component.Resources.AuResources.GetStringValue("var_reportLabel2_Name"))
            ' These are the same two report names that Test searches for among the database's
            ' reports.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

            '-- Appeller la fonction de fin de pré-test suivant l'application -------------------------------------------------------------------
            o_Ready = My.Component.PreTest.FinalTasks()
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return o_Ready
            End If

        Catch Err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Err As Exception
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Err)
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_pretest_error, Integer)
            Trace.TraceError("Error : " & winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw winApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
#End Region

#Region " Mandatory Functions "

    ''' <summary>
    ''' Grades the label report. Every failed check puts its feedback message into result and still
    ''' returns Ok, so the caller tells pass from fail through result, not through the ReadyState.
    ''' Score is set to 100 only on the path where every check passes. Checks stop at the first
    ''' failure, so the user sees one message at a time.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' Holds the lowercased name of the report found. It stays empty when no matching report
        ' exists, which also stops the Finally block from closing anything.
        Dim nomDoc As String = String.Empty


        Dim nomControle As String = String.Empty
        ' True when the report was already open before Test ran. The Finally block closes only a
        ' report that Test opened itself.
        Dim reportOpen As Boolean = False
        ' First records whether a matching report was found. It is later reset and reused as the
        ' pass flag for the control-naming loop.
        Dim reportExist As Boolean = False
        ' Assigned before the Try, so the caller's ByRef variable holds a fresh Result even if a
        ' later step throws.
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Vérification de l'existence de l'etat

            For Each reportInDB As Microsoft.Office.Interop.Access.Dao.Document In My.Component.ApplicationManager.Application.CurrentDb.Containers.Item("Reports").Documents
                ' The match ignores case and accepts either configured report name. The loop exits
                ' at the first match, so if both reports exist only the one met first in the
                ' Documents collection is graded.
                If reportInDB.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportLabel1_Name").ToLower Or reportInDB.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_reportLabel2_Name").ToLower Then
                    reportExist = True
                    nomDoc = reportInDB.Name.ToLower
                    Exit For
                End If
            Next

            ' With no matching report there is nothing to grade, so the SRF message is returned.
            If Not reportExist Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            Dim report As Microsoft.Office.Interop.Access.Report


            ' Application.Reports lists only open reports, so this loop decides whether the report
            ' must be opened before its properties can be read.
            For Each repo As Microsoft.Office.Interop.Access.Report In My.Component.ApplicationManager.Application.Reports
                If repo.Name.ToLower = nomDoc.ToLower Then
                    reportOpen = True
                    Exit For
                End If
            Next
            If Not reportOpen Then
                ' Opening in design view gives access to sections, controls and group levels
                ' without running the report.
                My.Component.ApplicationManager.Application.DoCmd.OpenReport(nomDoc, AcView.acViewDesign)
            End If

            report = My.Component.ApplicationManager.Application.Reports.Item(nomDoc)
            ' The record source must be the client table itself, ignoring case. A query or SQL
            ' statement as source fails with message B.
            If Not report.RecordSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Test Compte des controles dans la section détail ==> 4 controles
            If report.Section(AcSection.acDetail).Controls.Count <> 4 Then
                ' The #1 placeholder in the message is replaced with the actual count. For
                ' example, a detail section with 6 controls shows 6.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D").Replace("#1", report.Section(AcSection.acDetail).Controls.Count.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Test Compte des controles sur l'etat => 4 controles
            If report.Controls.Count <> 4 Then
                ' The detail section already has exactly 4 controls, so a report-wide count of 4
                ' means no other section (headers, footers or group sections) holds any control.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reset to True so the loop below can clear it on the first badly named or badly typed
            ' control.
            reportExist = True

            'Nomenclature des controles dans la section détail => les 4 controles doivent avoir leur nom commencant par le préfixe attendu
            For Each ctrl In report.Section(AcSection.acDetail).Controls

                ' Any control that is not a TextBox, such as a label, fails the naming check at
                ' once.
                If Not TypeOf (ctrl) Is Microsoft.Office.Interop.Access.TextBox Then
                    reportExist = False
                    Exit For
                End If
                nomControle = CType(ctrl, Microsoft.Office.Interop.Access.TextBox).Name

                ' Both the name and the var_startControlText prefix are lowercased, so the prefix
                ' check ignores case.
                If Not nomControle.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower) Then
                    reportExist = False
                    Exit For
                End If

                ' Replace removes every occurrence of the prefix, and what remains must be 2, 3, 4
                ' or 5. With prefix P, the name P3 leaves 3 and passes, while P6 or P3b fails.
                If nomControle.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") <> "2" And _
                   nomControle.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") <> "3" And _
                   nomControle.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") <> "4" And _
                   nomControle.ToLower.Replace(My.Component.Resources.AuResources.GetStringValue("var_startControlText").ToLower, "") <> "5" Then
                    reportExist = False
                    Exit For
                End If
            Next
            ' Reached when the first control that breaks the type or naming rule ended the loop
            ' early.
            If Not reportExist Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Controle Pour le 5eme label
            If CType(report.Section(AcSection.acDetail).Controls.Item(2), Microsoft.Office.Interop.Access.TextBox).ControlSource <> "= "" """ Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Recuperer le contenu du controle 2 ==> Pour le titre et le nom
            Dim controlSource01 As String = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2")), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
            'Recuperer le contenu du controle 3 => Pour l'adresse
            Dim controlSource02 As String = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "3")), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")
            'Recuperer le contenu du controle 4 => Pour la ligne vide
            Dim controlSource03 As String = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "4")), Microsoft.Office.Interop.Access.TextBox).ControlSource
            'Recuperer le contenu du controle 5 => Pour le code postal et la ville
            Dim controlSource04 As String = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5")), Microsoft.Office.Interop.Access.TextBox).ControlSource.Replace(" ", "")


            ' -------------------------------------------TEST 1---------------------------------------
            If controlSource01.ToLower <> ("=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & _
                               "&""""&" & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")") And _
                controlSource01.ToLower <> "=trim(" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & "&" & _
            My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")" And _
                controlSource01.ToLower <> "=""""&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & _
                "&""""&" & My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower Then

                ' Reached when the control with suffix 2, after all spaces are removed, matches
                ' none of three forms. With title field T and name field N these are
                ' =trim(T&""&N), =trim(T&N) and =""&T&""&N. Removing spaces also empties the
                ' quoted separator, so =Trim(T & " " & N) becomes =trim(T&""&N) and passes here.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-------------------------------------TEST 2----------------------------------------------
            If controlSource02.ToLower <> (My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower) And _
          controlSource02.ToLower <> ("=""""&[" & My.Component.Resources.AuResources.GetStringValue("var_fieldAddress_Name").ToLower & "]") Then

                ' After spaces are removed, the control with suffix 3 must be either the address
                ' field value A as configured or =""&[A]. The second form wraps the configured
                ' value in brackets. Both comparisons are lowercase.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-------------------------------------TEST   3-------------------------------------------
            If controlSource03.ToLower <> "="" """ And _
               controlSource03.ToLower <> "= "" """ Then

                ' The control with suffix 4 is compared without removing spaces, so only =" " or =
                ' " " passes. Lowercasing changes nothing for these literals.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            '---------------------------------------------------TEST 4 ===>DANGER!-----------------------------------------------
            If Not CType(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown"), Boolean) Then
                ' var_bOrder_CpTown is converted from its resource string with CType. A string
                ' that is not a Boolean literal throws InvalidCastException, which ends up wrapped
                ' as the test error. False means town field W first: the accepted forms are
                ' =trim(W&""&C), =trim(W&C) and =""&W&""&C, with postcode field C.
                If controlSource04.ToLower <> ("=trim(" & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & _
                               ("&""""&") & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")") And _
                controlSource04.ToLower <> ("=trim(" & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & _
                               ("&") & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")") And _
                controlSource04.ToLower <> ("=""""&" & _
                              My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & _
                              "&""""&" & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower) Then

                    ' Fails the town-first layout with the same message J used by tests 1 to 3.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                ' When the flag is True the postcode comes first: =trim(C&""&W), =trim(C&W) or
                ' =""&C&""&W.
                If controlSource04.ToLower <> ("=trim(" & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & _
                               ("&""""&") & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")") And _
                controlSource04.ToLower <> ("=trim(" & _
                               My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & _
                               ("&") & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")") And _
                controlSource04.ToLower <> ("=""""&" & _
                              My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & _
                              "&""""&" & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower) Then

                    ' Fails the postcode-first layout with message J.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_J")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If



            '------------------------------------------TEST 5------------------------------------------
            Dim refFirstname_LastName_withSpace = "=trim(" & _
                                                My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & _
                                                (" & "" """ & " & ") & _
                                                My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower & ")"

            ' The reference uses the same field order as the flag chose for test 4. For example,
            ' when the flag is True it is =trim(c & " " & w), with a real space between the
            ' quotes.
            Dim reftown_cp_with_space As String
            If CType(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown"), Boolean) Then
                reftown_cp_with_space = "=trim(" & _
                                              My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & _
                                              (" & "" """ & " & ") & _
                                              My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & ")"
            Else
                ' Town-first reference used when the flag is False.
                reftown_cp_with_space = "=trim(" & _
                                              My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & _
                                              (" & "" """ & " & ") & _
                                              My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & ")"
            End If

            '--------------------------------

            Dim finalrefFirstname_LastName As String = " & " & _
                                                       My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower & _
                                                       (" & "" """ & " & ") & _
                                                       My.Component.Resources.AuResources.GetStringValue("var_fieldName_Name").ToLower


            ' These tails, such as " & t & " " & n", are compared against the end of the raw
            ' control source. A source may then begin with other parts, provided it ends by
            ' joining the two fields with a space.
            Dim finalreftown_cp As String
            If Not CType(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown"), Boolean) Then

                finalreftown_cp = " & " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower & _
                                          (" & "" """ & " & ") & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower
            Else
                finalreftown_cp = " & " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower & _
                                          (" & "" """ & " & ") & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower
            End If

            '-------------------------------------------TEST 5------------------------------------------------
            controlSource01 = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldTitle_Name").ToLower).Replace("= ", "=")


            ' The control with suffix 5 is re-read, lowercased, with the space before its first
            ' field removed and then any "= " collapsed. For example, = Trim( W & " " & C) becomes
            ' =trim(w & " " & c), which matches the reference.
            If Not CType(My.Component.Resources.AuResources.GetStringValue("var_bOrder_CpTown"), Boolean) Then
                controlSource04 = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldTown_Name").ToLower).Replace("= ", "=")
            Else
                controlSource04 = CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.Replace(" " & My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower, My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower).Replace("= ", "=")
            End If


            ' Test 5 fails if either line fails. A line passes when its normalized source equals
            ' the trim reference or when its raw lowercased source ends with the matching tail.
            ' With title T and name N, =Trim(T & " " & N) passes by the first rule and =[X] & T &
            ' " " & N by the second.
            If (controlSource01.ToLower <> refFirstname_LastName_withSpace.ToLower And _
                Right(CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "2")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower, finalrefFirstname_LastName.Length) <> finalrefFirstname_LastName.ToLower) Or _
                (controlSource04.ToLower <> reftown_cp_with_space.ToLower And _
                    Right(CType(report.Controls.Item(CStr(My.Component.Resources.AuResources.GetStringValue("var_startControlText") & "5")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.ToLower, finalreftown_cp.Length) <> finalreftown_cp.ToLower) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '-------------------------------------------- TEST 6 -----------------------------------------------------------
            Dim groupCnt As Integer = countGroupLevels(report)
            ' countGroupLevels returns a value from 0 to 10. No grouping gives message G, and
            ' every grouping fault below gives message H.
            If groupCnt = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf groupCnt > 1 Then
                ' More than one grouping level fails, because the report must be grouped on a
                ' single field.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf report.OrderBy.Contains(",") And report.OrderByOn Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            ElseIf Not hasControlSource(report.GroupLevel(0)) Then

                ' If the first group level's ControlSource cannot be read, the report must sort on
                ' the postcode field instead. OrderBy must equal that field name with brackets
                ' removed, for example [C] becomes c, and OrderByOn must be True.
                If report.OrderBy.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") Or Not report.OrderByOn Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            ElseIf (CType(report.GroupLevel(0), GroupLevel).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And report.OrderBy.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "")) Or (CType(report.GroupLevel(0), GroupLevel).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And report.OrderBy.ToLower <= My.Component.Resources.AuResources.GetStringValue("var_fieldCp_Name").ToLower.Replace("[", "").Replace("]", "") And Not report.OrderByOn) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'If test ok
            result.Score = 100
            ' Only reached after every check, so this is the single place where the score is set.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch Err As WindowsApplicationException
            ' Runs the Finally block before rethrowing, so a report that Test opened is still
            ' closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Err As Exception
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Err)
            ' The test-phase number distinguishes grading failures from the other phases' errors.
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_test_error, Integer)
            Trace.TraceError("Error : " + winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw winApp
        Finally
            ' Runs on every exit path. It closes the report only when one was found and Test
            ' opened it, saving it with acSaveYes. A report the user already had open stays open.
            If nomDoc <> "" And reportOpen = False Then
                My.Component.ApplicationManager.Application.DoCmd.Close(AcObjectType.acReport, nomDoc, AcCloseSave.acSaveYes)
            End If

        End Try
        ' The ReadyState is Ok whether or not the checks passed; the outcome is carried by result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It runs the common close tasks, restores the database parameters
    ''' and closes the working file. It then closes other files and restores the user parameters
    ''' saved in PreInit. Finally it closes any files still open in the working folder and runs the
    ''' final tasks on it.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try


            Dim o_Ready As ReadyState

            'Appelle les fonctions par défaut commune pour toutes les applications (fermeture des pages, ...)
            o_Ready = My.Component.TestComplete.CommonTasks()
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' When the common tasks return None, the method first tries to close files left
                ' open in the working folder. If that fails, its own state is returned. Otherwise
                ' the original non-Ok state is still returned, so the rest of the cleanup is
                ' skipped either way.
                If o_Ready.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rInstance As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If Not rInstance.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rInstance
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return o_Ready
            End If

            'restore the parameters of the database
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' On ferme le fichier travail
            Call My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' ===== Fermeture des éventuels autres fichiers ========================================================================================================

            'vérifie si les autres fichiers ante-scénario sont fermés
            o_Ready = My.Component.TestComplete.CloseOtherFiles()
            ' By this point the database parameters have been restored and the working file
            ' closed. Both use values set up in PreInit and Init.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return o_Ready
            End If

            'restore the parameters of the application
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Vérifie si des fichiers Jalralor dans le dossier de travail "clients" ou "images" ne sont pas ouverts.
            o_Ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The working folder is checked again after the user parameters are restored, before
            ' the final tasks run on it.
            If Not o_Ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return o_Ready
            End If

            ' Runs last, after every file in the working folder is expected to be closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch Err As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Err As Exception
            Dim winApp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Err)
            winApp.ErrorNumber = CType(AssignedUnits.AU1x8508.enuExceptionNumber.AU1x8508_testcomplete_error, Integer)
            Trace.TraceError("Error : " + winApp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winApp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

    ''' <summary>
    ''' Gives each lifecycle phase a distinct error number, which is assigned to the wrapped
    ''' exception in that phase's catch block.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
           AU1x8508_preinit_error = 74685612
           AU1x8508_init_error = 74685613
           AU1x8508_initcomplete_error = 74685614
           AU1x8508_pretest_error = 74685615
           AU1x8508_test_error = 74685616
           AU1x8508_testcomplete_error = 74685617
     End Enum
#Region " Private functions "

    ''' <summary>
    ''' Comte le nombre de rupture de l'etat passé en parametre
    ''' </summary>
    ''' <param name="report">etat (Access) à analyser</param>
    ''' <returns>Le nombre de rupture</returns>
    ''' <remarks></remarks>
    Private Function countGroupLevels(ByVal report As Microsoft.Office.Interop.Access.Report) As Integer

        ' Counts group levels by reading GroupLevel(0), GroupLevel(1) and so on until a read
        ' throws or 10 reads succeed. The catch returns the number of reads that succeeded. For a
        ' report with one grouping, index 0 succeeds and index 1 throws, giving 1. With 10 or more
        ' levels the result is 10.
        TraceHelp.DebutTrace(Me.GetType.ToString, "countGroupLevels")
        Dim groupCnt As Integer

        Try
            groupCnt = 0
            Do While groupCnt < 10
                ' The value is never used. Only the read matters, because a throw is what ends the
                ' count.
                Dim tmpgroupe As GroupLevel = CType(report.GroupLevel(groupCnt), GroupLevel)
                groupCnt = groupCnt + 1
            Loop
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return groupCnt

        Catch Err As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "countGroupLevels")
            Return groupCnt
        End Try


    End Function

    ''' <summary>
    ''' Vérifie si l'étiquette possède une proriété source.
    '''  C'est à dire une rupture sur un champs. 
    ''' </summary>
    ''' <param name="group">Nom de l'étiquette</param>
    ''' <returns>Vrai si il y a une source, faux sinon</returns>
    ''' <remarks></remarks>
    Private Function hasControlSource(ByVal group As GroupLevel) As Boolean

        ' Returns True if reading the group level's ControlSource succeeds and False if the read
        ' throws. The value itself is discarded. Test uses False to demand a postcode sort instead
        ' of a postcode group.
        TraceHelp.DebutTrace(Me.GetType.ToString, "hasControlSource")
        Dim source As String

        Try
            source = group.ControlSource
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "True")
            Return True
        Catch Err As Exception
            TraceHelp.FinTrace(Me.GetType.ToString, "hasControlSource", "False")
            Return False
        End Try
    End Function

#End Region

End Class
