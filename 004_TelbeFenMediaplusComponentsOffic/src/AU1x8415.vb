' Runs one graded exercise through the host's lifecycle phases against a Microsoft Access
' database. PreInit checks the component and empties the working folder. Init copies the source
' database into that folder and opens the copy. InitComplete opens the configured report in design
' view and records the table's field names. PreTest runs an ordered chain of guards, Test grades a
' header label's font settings, and TestComplete restores saved settings and closes files. Each
' phase stops at the first helper that returns a non-Ok ready state and passes that state back,
' and the userParams and initFieldTable fields carry state between phases, so the phases rely on
' being called in that order.
Imports TelbeFen.Common.Exceptions
Imports MsAccess = Microsoft.Office.Interop.Access
Imports System.Reflection
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component

''' <summary>
''' Overrides every lifecycle phase of AssignedUnitModel. On success, each phase except Test returns
''' the base class's own result for that phase rather than a fixed Ok.
''' </summary>
Class AU1x8415
    Inherits AssignedUnitModel

#Region "Properties"

    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this object in PreInit, and RestoreParamDatabase
    ''' and RestoreParamUser read it back in TestComplete, so one instance has to survive from the
    ''' first phase to the last.
    ''' </summary>
    Dim userParams As New UserParameters
    ''' <summary>
    ''' Shared helper that empties the working folder in PreInit and reads the table's field names
    ''' in InitComplete.
    ''' </summary>
    Dim commonTools As New Tools.Common
    Dim dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Starts as an empty list built at declaration. InitComplete replaces it with the table's
    ''' field names, and PreTest hands it to FieldTableOK, so a PreTest run before InitComplete
    ''' would compare against the empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString
#End Region

#Region "Constructors"

#End Region

#Region "Methods"

#Region "Overridable methods"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Every phase reads the source folder, the working folder and the working file path through
    ''' this property. Setting a different Paths value between phases therefore changes where files
    ''' are copied, opened, checked and closed.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Pré-initialisation de l'unité d'apprentissage
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each DebutTrace in this class is paired with a FinTrace on every way out of the method:
        ' early returns, both catch blocks and the normal end.
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            Dim rdystaTemp As Client.Plugin.Base.AssignedUnit.ReadyState
            ' common init tool
            ' If paths(key) (or ressources(key)) is mandatory and it is not reference as an unit value in FOAD
            '   FOAD must send a pre-init exception error

            'appel de la preinit pour initialiser les composants entre autre
            rdystaTemp = My.Component.PreInit.initAU(Me.Resources)
            ' initAU has to succeed first. A non-Ok state is returned as is, before the working
            ' folder is emptied or any registry value or user parameter is saved.
            If rdystaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdystaTemp
            End If

            ' The application check runs only after initAU succeeded. A failure here also returns
            ' before anything on disk or in the registry is touched, so nothing needs undoing.
            rdystaTemp = My.Component.PreInit.IsValidApplication
            If rdystaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdystaTemp
            End If

            ' On vide les fichiers du dossier Jalralor
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            'on sauvegarde certaines valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParams)
            'actions communes
            My.Component.PreInit.CommonTasks()
            'on sauvegarde un paramètre de l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            'actions de fin pour preinit
            My.Component.PreInit.FinalTasks(userParams)


        Catch ex As WindowsApplicationException

            ' Exceptions that are already of the product type are rethrown with a bare Throw, so
            ' their own error number and stack trace reach the caller unchanged.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped, with the original kept as the inner exception, and
            ' is logged through Trace before being thrown.
            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            ' Error numbers count up from 74685516 for PreInit, so init is 74685517, initcomplete
            ' 74685518, pretest 74685519, test 74685520 and testcomplete 74685521. The number
            ' alone tells the caller which phase failed.
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_preinit_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw auex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Reached only when every step succeeded. By then the working folder is empty and
        ' userParams holds the values that TestComplete later restores.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de l'unité d'apprentissage
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear the reference on every
        ' path, including the early return and both catch blocks.
        Dim FileInfosTemp As Client.Plugin.Base.Component.FileInfos
        Try

            Dim rdyStaTemp As Client.Plugin.Base.AssignedUnit.ReadyState
            ' common init tool
            ' If paths(key) (or ressources(key)) is mandatory and it is not reference as an unit value in FOAD
            '   FOAD must send a pre-init exception error
            'COMMON INIT

            rdyStaTemp = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state from the common init tasks ends the phase before any file is copied
            ' or opened.
            If rdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return rdyStaTemp
            End If

            ' The source folder and destination folder come from Paths. The single FileInfos added
            ' below names the file on each side through the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            Dim FoldersInfosTemp As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder}
            FileInfosTemp = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FoldersInfosTemp.FileInfosList.Add(FileInfosTemp)
            ' The copy has to complete before the next line, because that line opens the copied
            ' file in the working folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfosTemp, False)

            ' Opens the working copy non-exclusively. Paths is indexed with the same key that
            ' named the destination file, so that entry has to point at the file just copied.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            'actions de fin pour init         
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception

            ' The message text matches the one used by InitComplete, so the error number is what
            ' separates an Init failure from an InitComplete failure.
            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_init_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw auex

        Finally
            FileInfosTemp = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' Reached only after the working database is open in Access and the final init tasks have
        ' run.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Initialisation complète de UA
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            Dim RdyStaTemp As Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state from the common tasks returns before the report is opened or the
            ' field list is read.
            RdyStaTemp = My.Component.InitComplete.CommonTasks()
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return RdyStaTemp
            End If

            ' ouverture de l'état
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(MsAccess.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' The report is opened in design view, which matters in two later phases. Test reaches
            ' the label through Application.Reports, and in Access that collection lists only
            ' reports that are currently open. PreTest also checks that the report is open, active
            ' and in a valid mode.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcView.acViewDesign)

            'init la liste des champs d'une table pour le controle sur la source du controle texte
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'actions de fin pour initcomplete
            RdyStaTemp = My.Component.InitComplete.FinalTasks()
            ' FinalTasks runs after the field list was captured, so even when it returns a non-Ok
            ' state, initFieldTable already holds the names read above.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return RdyStaTemp
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' Any failure opening the report or reading the fields ends up here, tagged with the
            ' initcomplete number.
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_initcomplete_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw auex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré_test de UA
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim RdyStaTemp As Client.Plugin.Base.AssignedUnit.ReadyState

            RdyStaTemp = My.Component.PreTest.CommonTasks()
            ' The checks below run in a fixed order, and each non-Ok state ends the phase at once.
            ' The state returned is therefore the one from the earliest failing check, and the
            ' later checks never run.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'on active access
            My.Component.ApplicationManager.Activate()

            'check if database opened in our working database
            RdyStaTemp = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' Runs after Activate brings Access forward. It compares the database open in Access
            ' with the working file path stored under File_DestinationName_1, so a database other
            ' than the copy made by Init stops the phase here.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null table object 
            RdyStaTemp = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)
            ' Existence of the table and then the report is tested before any check that reads
            ' their state. Every later check looks these objects up by the same resource names.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null report object 
            RdyStaTemp = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not opened object 
            RdyStaTemp = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            ' Open and active states are checked for the report only. The table is checked just
            ' for existence and mode.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check no activated object 
            RdyStaTemp = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check no edit mode 
            RdyStaTemp = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False and, like every other check, ends the phase on a
            ' non-Ok state.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null table empty mode 
            RdyStaTemp = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), MsAccess.AcObjectType.acTable)
            ' The same IsValidMode helper is applied first to the table and then to the report,
            ' each with its own object type.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null report design mode 
            RdyStaTemp = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcObjectType.acReport)
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check source report
            RdyStaTemp = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Receives both the report name and the table name, and runs only after both objects
            ' were found to exist.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null section
            RdyStaTemp = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acHeader)
            ' The header section is checked before the label inside it, and the label before its
            ' text, so each lookup runs only on something already found.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check not null label control
            RdyStaTemp = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acHeader, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), MsAccess.AcControlType.acLabel)
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check label text
            RdyStaTemp = My.Component.PreTest.TextLabelOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), MsAccess.AcSection.acHeader, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), My.Component.Resources.AuResources.GetStringValue("Var_LabelText"))
            ' Uses the same report, header section and label name that Test reads, so a label that
            ' passes here is the one Test grades.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'check table fields
            RdyStaTemp = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table against the names captured in InitComplete. The list reflects the
            ' table as it was when that phase ran.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

            'pretest fin
            RdyStaTemp = My.Component.PreTest.FinalTasks()
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return RdyStaTemp
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_pretest_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw auex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        ' Reached only when every check above returned Ok, including the final pretest tasks.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test de UA
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Declared before the Try so that the Finally block can drop the label reference on every
        ' exit, including the early returns inside the If chain.
        Dim LabelName As MsAccess.Label = Nothing
        ' result is replaced by a new object on entry, so anything the caller put in it is
        ' discarded. Only the all-pass branch sets Score.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            'recuperation d'object utilise dans le traitement
            LabelName = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(MsAccess.AcSection.acHeader).Controls(My.Component.Resources.AuResources.GetStringValue("Var_LabelName"))

            ' The checks run in order and the first match wins: a matching branch sets a response
            ' message and returns Ok without setting Score. For example, a label in Arial at size
            ' 11 skips this branch and receives Html_Response_B. Because of ToLower, Calibri
            ' matches in any letter case.
            If LabelName.FontName.ToLower = "calibri" Then
                'premiere verification police du label egale a calibri
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf LabelName.FontSize = 11 Then
                'deuxieme verification taille de police du label sont pas laisse par default
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                ' Reached only when the font name is not calibri and the size equals exactly 11.
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf LabelName.ForeColor = 8355711 Then
                'troisieme verification couleur de police du label mise en gris
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                ' ForeColor is compared with the fixed value 8355711 exactly, so any other value
                ' moves on to the italic check.
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf LabelName.FontItalic = False Then
                'quatrieme verification police du label en italique
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                ' Reached only when none of the first three checks matched, so Html_Response_D is
                ' given only for a non-italic label.
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'toutes les verifications sont correctes.
                result.Score = 100
                ' Only a label that matches none of the four checks falls out of the If. It gets a
                ' Score of 100 and the HtmlWellDone message, and the trace at the end of the
                ' method then records Ok.
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception

            ' Any failure reading the label is wrapped here with the test error number. Examples
            ' are a report that is not open in Access or a label name that is not found in the
            ' header section.
            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_test_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw auex

        Finally
            ' Runs on every exit, including the returns inside the If chain, so the label
            ' reference is always released.
            LabelName = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns a fixed Ok rather than the base class result. The
        ' grade reaches the caller through result instead.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' testComplete de UA
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim RdyStaTemp As Client.Plugin.Base.AssignedUnit.ReadyState

            RdyStaTemp = My.Component.TestComplete.CommonTasks()
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing every file in the working
                ' folder before returning. If that close fails, its state is returned instead of
                ' None. Any other non-Ok state is returned with nothing closed.
                If RdyStaTemp.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim RdyStaClose As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If RdyStaClose.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return RdyStaClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return RdyStaTemp
            End If
            'on restore le parametre utilisateur
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            'on ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            'ferme les fichiers sources
            RdyStaTemp = My.Component.TestComplete.CloseOtherFiles()
            ' Order of the cleanup: the database parameter is restored while the working file is
            ' still open, then that file and the other files are closed, and only then is the user
            ' parameter restored. Both restores read the values saved in userParams during
            ' PreInit.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return RdyStaTemp
            End If

            'on restore le parametre utilisateur
            My.Component.TestComplete.RestoreParamUser(userParams)

            'on ferme tous les fichiers de travail
            RdyStaTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' Closing everything left in the working folder comes after the individual closes
            ' above. A non-Ok state here skips the final tasks.
            If RdyStaTemp.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return RdyStaTemp
            End If

            'actions terminales pour testcomplete
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            ' Wrapped with the testcomplete number. Anything closed before the failure stays
            ' closed, and anything not yet restored stays as it was.
            Dim auex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            auex.ErrorNumber = enuExceptionNumber.AU1x8415_testcomplete_error
            Trace.TraceError("Error : " & auex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw auex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        ' Reached only after every file was closed, both parameters were restored and the final
        ' tasks ran on the working folder.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

#Region "Attributes"
    'Enumeration

    ''' <summary>
    ''' Defines product errors number range.
    ''' </summary>
    Private Enum enuExceptionNumber
        'pre-init
        AU1x8415_preinit_error = 74685516
        'init
        AU1x8415_init_error
        'init-complete
        AU1x8415_initcomplete_error
        'pre-test
        AU1x8415_pretest_error
        'post-test
        AU1x8415_test_error
        'tes-complete
        AU1x8415_testcomplete_error

    End Enum

#End Region

End Class
