' Grades one exercise in an Access database through the plugin's phases, called in the order
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder
' and stores user and registry settings in userParams, which TestComplete uses again to restore
' them. Init copies the template database into the working folder and opens it. InitComplete opens
' the report in design view and takes a snapshot of the table's field names into initFieldTable,
' and PreTest checks the table against that snapshot. Test reads the conditional formatting of one
' text box to pick a message and score, and TestComplete restores settings and closes files.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Tracing
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Every phase follows the same pattern. Each check that returns a state other than Ok ends the
''' phase early with that state. A WindowsApplicationException is passed on unchanged. Any other
''' exception is wrapped with this class's error number for that phase, logged, and thrown.
''' </summary>
Friend Class AU1x8418
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser, so one instance must run both phases.
    ''' </summary>
    Private userParams As New UserParameters
    Private commonTools As New Tools.Common
    Private dialogTool As New DialogBox

    ''' <summary>
    ''' Starts as an empty list and is filled only in InitComplete. If PreTest ran without
    ''' InitComplete first, FieldTableOK would receive this empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

#Region "Constructeur"

    ''' <summary>
    ''' One error number per phase. Each is set on the wrapping exception so a log entry shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x8418_preinit_error = 74685534
        AU1x8418_init_error = 74685535
        AU1x8418_initcomplete_error = 74685536
        AU1x8418_pretest_error = 74685537
        AU1x8418_test_error = 74685538
        AU1x8418_testcomplete_error = 74685539

    End Enum

#End Region

#Region "Proprietes"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gives the base's pioPaths a typed view. The getter's CType throws InvalidCastException if
    ''' pioPaths holds a Paths object of another type. WorkingFolder, SourceFilePath and
    ''' Item("File_DestinationName_1") are all read through this property.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methode"

#Region "iPreInit"

    ''' <summary>
    ''' Runs two gating checks, first the common initAU and then IsValidApplication, before touching
    ''' the file system. Only when both return Ok is the working folder emptied and are the settings
    ''' saved.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim state As AssignedUnit.ReadyState
            'Etapes communes
            state = My.Component.PreInit.initAU(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            'Verification que l'application est bien active
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If


            'Etape specifique à l'application
            'vide le dossier de travail
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            'save registry values
            My.Component.PreInit.SaveRegistryValues(userParams)

            'application dependent functions
            My.Component.PreInit.CommonTasks()

            'save parametres utilisateurs
            My.Component.PreInit.SaveParamUser(userParams)

            ' etapes finales
            My.Component.PreInit.FinalTasks(userParams)

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            ' A bare Throw keeps the original stack trace. It also keeps the error number set by
            ' whoever raised the exception, instead of replacing it with the preinit number.
            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_preinit_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())


            'Avertit le modele que la phase de preinit est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw appException
        End Try

        'Avertit le modele que la phase de preinit est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when nothing threw. The final state comes from the base class.
        Return MyBase.PreInit

    End Function

#End Region


#Region "Init"

    ''' <summary>
    ''' fileNames is declared outside the Try so the Finally block can clear it on every exit path,
    ''' including the early return.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fileNames As FileInfos

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")


        Try
            'Etapes communes  
            Dim state As AssignedUnit.ReadyState
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return state
            End If


            'Etapes specifiques à l'application  


            'copie le fichier source gabarit dans le dossier de travail
            Dim folderNames As New FolderInfos
            ' Builds a copy request with one file pair. The source and destination file names both
            ' come from resources, and they are copied from SourceFilePath into WorkingFolder.
            folderNames.SourceFolder = Paths.SourceFilePath
            folderNames.DestinationFolder = Paths.WorkingFolder
            ' The destination key "File_DestinationName_1" is the same key used in Paths.Item when
            ' the database is opened here, checked in PreTest and closed in TestComplete.
            fileNames = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderNames.FileInfosList.Add(fileNames)
            ' The copy must finish before OpenCurrentDatabase runs on the next code line, because
            ' that call opens the copied file, not the template.
            FileSystem.FileCopy(folderNames, False)

            'Ouvre la db
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))


            'Etapes finales   
            My.Component.Init.FinalTasks()

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_init_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())


            'Avertit le modele que la phase d'init est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw appException
        Finally
            ' Runs on success, on the early return and on every exception path.
            fileNames = Nothing


        End Try

        'Avertit le modele que la phase d'init est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init

    End Function

#End Region


#Region "Initcomplete"

    ''' <summary>
    ''' Prepares what PreTest and Test depend on: the report open in design view and the table's
    ''' field-name snapshot.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'Etapes communes
            Dim state As AssignedUnit.ReadyState
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

            'Etapes specifiques à l'application  

            'Ouverture du rapport
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' Access's Reports collection holds only open reports. Opening the report here is what
            ' lets Test look it up by name and read its controls' format conditions in design
            ' view.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            'récuperation des paramètres de la table 
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)


            'Etapes finales   
            state = My.Component.InitComplete.FinalTasks()
            ' Unlike PreInit and Init, this phase checks the state returned by the final tasks and
            ' stops on a non-Ok result.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return state
            End If

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_initcomplete_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())


            'Avertit le modele que la phase d'initcomplete est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw appException
        End Try

        'Avertit le modele que la phase d'initcomplete est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region


#Region "Pretest"

    ''' <summary>
    ''' Checks run in a fixed order, and the first non-Ok state is returned. The order is: common
    ''' tasks, the database is open, the table and report exist, the report is open and active, not
    ''' in edit mode, valid modes for the table then the report, the report matches its model, the
    ''' detail section exists, the text box exists, and the table fields match.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Etapes communes
            Dim state As AssignedUnit.ReadyState
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Verification db ouverte
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Etapes specifiques à l'application  

            'Test si la table existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test si le rapport existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'le rapport est il ouvert ?
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'le rapport est il actif ?
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If


            'Verification du mode edition
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Valid modes 
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' Valid modes 
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'le rapport est il son modele (modele conforme) ?
            state = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            ' La section detail du rapport existe t'elle ?
            state = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acDetail)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'le controle existe t'il ?
            state = My.Component.PreTest.isControlExist( _
            My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
            Microsoft.Office.Interop.Access.AcSection.acDetail, _
            My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), _
            Microsoft.Office.Interop.Access.AcControlType.acTextBox)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test si les champs de la table sont conformes 
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If


            'Etapes finales
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_pretest_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())


            'Avertit le modele que la phase du pretest est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw appException
        End Try

        'Avertit le modele que la phase du pretest est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Always returns Ok when no exception occurs. The grade is carried only in result, which
    ''' starts as a new Result so a stale value from the caller is never kept. Unlike the other
    ''' phases, it runs no common tasks and never calls the base method.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        result = New AssignedUnit.Result()

        'oject 
        Dim conditions As Microsoft.Office.Interop.Access.FormatConditions = Nothing

        'trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")


        Try
            'Etapes specifiques à l'application  

            'Ouverture du rapport
            conditions = CType(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).FormatConditions

            'mise en forme conditionnelle
            'police bleue
            'valeur >= 1000
            Select Case conditions.Count
                ' No conditional format at all gets the SRF message, with no score set.
                Case 0
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                ' Two or more conditions get message B without inspecting any of them. For
                ' example, a Count of 2 lands here even if the first condition would match.
                Case Is > 1
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Case Else
                    ' Count is exactly 1 here. All three parts must match: operator, Expression1
                    ' as the text "1000", and ForeColor 13020235. VB's Or evaluates all three
                    ' comparisons. For example, a rule with operator acGreaterThan and value 1000
                    ' fails on the operator alone and gets message C.
                    If conditions.Item(0).Operator <> Microsoft.Office.Interop.Access.AcFormatConditionOperator.acGreaterThanOrEqual Or conditions.Item(0).Expression1 <> "1000" Or conditions.Item(0).ForeColor <> 13020235 Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
            End Select

            ' donne le resultat de la premiere mise en page
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_test_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())


            'Avertit le modele que la phase test est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw appException
        Finally

            'libere la memoire
            conditions = Nothing

        End Try

        'Trace
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        'Avertit le modele que la phase test est terminé
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region


#Region "Testcomplete"

    ''' <summary>
    ''' Undoes the earlier phases in this order: restore the database parameters, close the working
    ''' file, close other files, restore user parameters, close everything in the working folder,
    ''' then the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Trace
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'Etapes communes
            Dim state As AssignedUnit.ReadyState
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers a cleanup of the working
                ' folder. If that cleanup fails, its state is returned instead of None. Otherwise
                ' the original None is returned. Any other non-Ok state is returned with no
                ' cleanup.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeResult
                    End If


                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Etapes specifiques à l'application
            My.Component.TestComplete.RestoreParamDatabase(userParams)
            ' Closes the file that Init copied and opened, found under the same
            ' "File_DestinationName_1" key.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Runs after the working file and the other files have been closed, and before the
            ' final tasks receive the same working folder.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If


            'Etapes finales
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

            'Trace error
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw

            'Trace error
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8418_testcomplete_error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString())

            'Avertit le modele que la phase du testcomplete est terminé
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw appException


        End Try

        ' Avertit le modele que la phase du testcomplete est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Reached only when every check returned Ok and nothing threw. The final state comes from
        ' the base class.
        Return MyBase.TestComplete

    End Function

#End Region



#End Region

End Class
