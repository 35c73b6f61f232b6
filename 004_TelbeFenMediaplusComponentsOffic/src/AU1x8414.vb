' Runs one Access exercise through the plugin lifecycle, with each phase override calling the
' matching My.Component helper group and then the base implementation. PreInit checks the
' application, empties the working folder and saves user and registry settings. Init copies the
' source database into that folder and opens the copy, and InitComplete opens the configured
' report in design view and records the table's field names. PreTest checks the database, table,
' report, section, text box and fields before Test scores the text box width, and TestComplete
' restores the saved settings and closes files. The phases depend on this order because later ones
' read state that earlier ones set.
#Region "References"
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports System.Globalization
#End Region

''' <summary>
''' Every phase override follows one pattern: open a trace, stop early and return the first helper
''' ReadyState that is not Ok, let a WindowsApplicationException pass through unchanged, and wrap
''' any other exception in a new WindowsApplicationException carrying this phase's number from
''' enuExceptionNumber. Each exit path calls FinTrace before returning or throwing, so every
''' DebutTrace is matched.
''' </summary>
Friend Class AU1x8414
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the settings captured in PreInit by SaveRegistryValues and SaveParamUser; TestComplete
    ''' hands this same instance to RestoreParamDatabase and RestoreParamUser, so all phases must
    ''' run on one instance.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Field names of the configured table, filled by InitComplete and passed to FieldTableOK in
    ''' PreTest; if PreTest ran without InitComplete it would pass the empty list created here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' Only the first member has an explicit value and each later one counts up by one, so
    ''' init_error is 74685511 and testcomplete_error is 74685515. A phase assigns its member to
    ''' ErrorNumber only when it wraps an exception that is not already a
    ''' WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8414_preinit_error = 74685510
        AU1x8414_init_error
        AU1x8414_initcomplete_error
        AU1x8414_pretest_error
        AU1x8414_test_error
        AU1x8414_testcomplete_error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths to expose the shared pioPaths field as Component.Paths, giving
    ''' WorkingFolder, SourceFilePath and lookup by resource key; the getter casts, so a pioPaths of
    ''' another type would throw here.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the helper state as soon as initialisation from Resources or the application check
    ''' is not Ok; otherwise it prepares the working folder and settings and returns the base
    ''' PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Initialisation des propriétés de l'ActivityFactory
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Vérification de l'application
            state = My.Component.PreInit.IsValidApplication
            ' The application check runs only after initAU has succeeded, so it can rely on the
            ' properties initAU sets from Resources.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Emptying the working folder here clears it before Init copies the working file into
            ' it. The userParameters filled by the next calls are what TestComplete later passes
            ' to its restore calls.
            common.emptyTheFolder(Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        ' Reached only when no early return or exception happened; the final ReadyState comes from
        ' the base class, not from this override.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from SourceFilePath into WorkingFolder under the
    ''' File_DestinationName_1 name, then opens that copy in Access, so the exercise works on the
    ''' copy and not on the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' CommonTasks receives the component resources; a non-Ok state skips both the copy and
            ' the open.
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return CType(state, AssignedUnit.ReadyState)
            End If

            Dim objFolderInfos As New Client.Plugin.Base.Component.FolderInfos()
            objFolderInfos.SourceFolder = Paths.SourceFilePath 'Répertoire source	 
            objFolderInfos.DestinationFolder = Paths.WorkingFolder 'Répertoire destination

            objFileInfos = New Client.Plugin.Base.Component.FileInfos( _
                My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos) 'référence du fichier
            ' After the copy, the open step looks up the same File_DestinationName_1 key through
            ' Paths to find the copied database.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' ouvre le nouveau fichier de travail 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
        "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
        Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_init_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Finally runs on every exit, including the early return and both rethrow paths, and
            ' drops the local reference.
            objFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Opens the configured report in design view and captures the table's field names before the
    ''' exercise starts. PreTest later checks that this report is open and activated and passes the
    ''' captured names to FieldTableOK.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
            ' Selection du rapport
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, _
                                                              My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                              True)
            ' Modification du rapport
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                            Microsoft.Office.Interop.Access.AcView.acViewDesign, , , _
                                                            Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

            ' getFields reads the Var_Table table with paramField.name and True; the returned list
            ' replaces the empty one created at construction.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' FinalTasks can still return a non-Ok state after the report has been opened and the
            ' fields captured, and that state is passed back as is.
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
        "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
        Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks, stopping at the first non-Ok state, so the caller learns the
    ''' earliest failed precondition. The order matters: the database must be open before the table
    ''' and report are looked up. The report, its group level 1 header section and the text box must
    ''' exist before Test reads the box's width with no checks of its own.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            My.Component.ApplicationManager.Activate()
            ' Vérification que le fichier est ouvert
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' IsDatabaseOpened is given the copied file through the same Paths lookup Init used to
            ' open it.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifie que la table existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                        Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que le rapport existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                        Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que le rapport est ouvert
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                        Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que le rapport est activé
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                        Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' IsInEditMode is called with False, and the two IsValidMode calls then cover the
            ' table and the report in turn; a non-Ok result from any of them ends PreTest the same
            ' way as the existence checks.
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                       Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que le rapport source est correctement créé
            state = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                          My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que la section existe dans le rapport
            state = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                                Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie que la zone de texte existe dans la section
            state = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), _
                                                          Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, _
                                                          My.Component.Resources.AuResources.GetStringValue("Var_TextBoxName"), _
                                                          Microsoft.Office.Interop.Access.AcControlType.acTextBox)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Vérifie les champs de la table
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                        initFieldTable)
            ' The field check works on the list captured in InitComplete, so its outcome depends
            ' on that phase having run on this instance.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
             "Une erreur est survenue durant la phase de pré-test de la classe : " & _
             Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_pretest_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced with a new Result before the Try, so the caller gets a fresh object even
    ''' when an exception escapes. The expected width depends on the current region: 1701 when
    ''' RegionInfo.CurrentRegion.IsMetric is true, 1800 otherwise, compared exactly with the text
    ''' box Width.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lngWidthText As Single = 0
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' The text box is reached through Reports by the Var_Report name, then the group level
            ' 1 header section, then Controls by Var_TextBoxName. PreTest has already checked each
            ' of these, and a failure here would surface as a wrapped test_error.
            Dim actControl As Microsoft.Office.Interop.Access.TextBox = _
           (CType(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")), _
           Microsoft.Office.Interop.Access.Report).Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header).Controls(My.Component.Resources.AuResources.GetStringValue( _
                                                                                 "Var_TextBoxName")))

            ' Example: on a metric system with the box 1701 wide the values are equal and the
            ' score is 100; on a non-metric system the same 1701 differs from 1800 and the SRF
            ' message is set instead.
            If RegionInfo.CurrentRegion.IsMetric = True Then
                lngWidthText = 1701
            Else
                lngWidthText = 1800
            End If

            ' A mismatch is not an error: the method still returns Ok without setting Score, puts
            ' the Html_Response_SRF text in Message, and ends the trace with that key instead of
            ' "Ok".
            If actControl.Width <> lngWidthText Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only an exact width match gives the full score and the well-done message; the
                ' outcome travels in result, not in the returned state, which is Ok either way.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
             "Une erreur est survenue durant la phase du test de la classe : " & _
             Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_test_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Undoes the session by restoring database and user settings from userParameters, closing the
    ''' working file and other files, and finally passing WorkingFolder to finalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Ferme tous les documents ouverts 
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the working folder's files are still closed
                ' before returning; a failed close replaces the original state, otherwise None is
                ' returned. Any other non-Ok state returns at once, with no settings restored.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' Restauration des paramétres d'origine de la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Database settings are restored and the working file closed before this call; a
            ' non-Ok state here returns before RestoreParamUser runs.
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restauration des paramétres d'origine de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Files in the working folder are closed after the user settings are restored and
            ' before finalTasks receives the same folder.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
       "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
       Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8414_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' As in the other phases, the returned state comes from the base TestComplete once every
        ' step has succeeded.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

End Class
