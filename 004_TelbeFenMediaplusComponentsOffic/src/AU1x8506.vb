' Grades one assigned unit run against Microsoft Access, stepping through the PreInit, Init,
' InitComplete, PreTest, Test and TestComplete phases that the base class defines. PreInit empties
' the working folder and saves the user's settings. Init copies one source database into that
' folder and opens it. InitComplete records the article table's field names and opens the articles
' report in design view. PreTest checks that the database, the table and the report are still
' usable and unchanged, Test scores the report's filter settings, and TestComplete restores the
' saved settings and closes files. Each phase pairs DebutTrace with a FinTrace on every exit, and
' rewraps any unexpected exception with that phase's error number.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Class AU1x8506
    Inherits AssignedUnitModel

#Region "Declaration des variables de la class"
    ''' <summary>
    ''' Holds the user's settings across the lifecycle. PreInit passes it to SaveRegistryValues and
    ''' SaveParamUser, and TestComplete passes it to RestoreParamDatabase and RestoreParamUser, so
    ''' this one instance must survive from the first phase to the last.
    ''' </summary>
    Private userParameters As New UserParameters
    ''' <summary>
    ''' Supplies the folder emptying used in PreInit and the field list read in InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New DialogBox
    ''' <summary>
    ''' Holds the article table's field names as captured in InitComplete, before the user edits
    ''' anything. PreTest hands it to FieldTableOK as the reference list. It stays an empty list if
    ''' InitComplete never reaches the capture.
    ''' </summary>
    Private initFieldTable As New MyListOfString

#End Region

#Region "Declaration des propriétés"
#Region "Guid"
    ' Retourne le Guid de la classe (géré dans metadata.xml)
    ' ------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Paths"
    ' Pour appeler Paths afin que tout soit reconnu dans la classe, 
    ' puis child.paths pour la mise valeur de la propriété
    ' ----------------------------------------------------------------
    Protected Property Paths() As Component.Paths
        Get
            ' Narrows the base field pioPaths to Component.Paths. The result is used both for
            ' folder properties and, indexed by a resource key such as "File_DestinationName_1",
            ' to get the working copy's path.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "Cycle"

    ''' <summary>
    ''' Runs the setup steps in a fixed order and stops at the first check that is not Ok. It
    ''' returns that state as is, so MyBase.PreInit is then skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' The working folder is emptied before Init copies the database into it, so files left by
        ' an earlier run cannot linger beside the new copy.
        Try
            ' Initialisation des variables globales depuis la base de donnees
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok result from initAU stops the phase before the application check or any
            ' folder or registry change.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' Reuses result for the second gate, checked the same way as the first.
            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace		
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            'Vider le dossier work
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarder les cles de registres 
            'avant de positionner les parametres du user
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Executer les operations communes
            My.Component.PreInit.CommonTasks()

            'Sauvegarder les parametres du user
            My.Component.PreInit.SaveParamUser(userParameters)

            'Executer les operations specifiques a l'unite d'apprentissage
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            'Terminer la trace					
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' An exception already of type WindowsApplicationException is rethrown unchanged,
            ' keeping its own error number instead of being wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception and tagged
            ' with this phase's number from enuExceptionNumber.
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_preinit_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace	
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw errExc
        End Try
        'Terminer la trace	
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' After all the steps succeed, the base class's PreInit supplies the state that is
        ' returned, rather than a plain Ok.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single source file into the working folder and opens the copy in Access. Closing
    ''' and restoring happen in TestComplete.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Démarre la trace	
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside the Try so that the Finally block can clear it on every exit path.
        Dim file1 As FileInfos
        Try
            'Traitement et/ou controle	
            'Avant initialisation (Toujours OK)
            Dim result As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok result from the common tasks ends Init before any file is copied or opened.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace		
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return result
            End If

            Dim folder As FolderInfos

            ' The copy goes from Paths.SourceFilePath to Paths.WorkingFolder, which PreInit
            ' emptied.
            folder = New FolderInfos
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.WorkingFolder

            'creation du module FileSystem()
            'File_SourceName = pour voir toutes les données
            file1 = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only this one file is queued, so the list carries exactly one source and destination
            ' name pair.
            folder.FileInfosList.Add(file1)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folder, False)

            ' Opens the copied database, not the source, with Exclusive set to False. Every later
            ' phase works on this same working copy, found by the same "File_DestinationName_1"
            ' key.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

            'Finit la mise en place de la page
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            'Terminer la trace			
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            'trace / loggue l'exception et la renvoie à son parent
            Throw
        Catch ex As Exception
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_init_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace			
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw errExc
        Finally
            ' Runs after the early return at the common-task check and after each rethrow, as well
            ' as on success.
            file1 = Nothing
        End Try
        'Terminer la trace			
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Readies the exercise after the database is open. It selects the articles report, captures
    ''' the table's fields, opens the report in design view, and then runs the final common tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Démarre la trace		
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'After initialisation
            Dim result As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If


            ' The final True argument selects the report in the Access navigation pane rather than
            ' in an open object.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), True)


            ' Captures the field names before the report is opened for editing. PreTest later
            ' compares the live table against this list to detect structural changes.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            ' Design view leaves the report's filter properties open to the user's changes, and
            ' Test reads those properties.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), AcView.acViewDesign)

            ' Runs only if the select, the capture and the open all succeeded, because any failure
            ' among them throws into the Catch blocks.
            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace					
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            'Terminer la trace				
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_initcomplete_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace		
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw errExc
        End Try
        'Terminer la trace		
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in order and returns the first result that is not Ok. The checks
    ''' cover the database being open, the table and report existing, the edit and view modes, the
    ''' field list and the report's source.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Before test
            Dim result As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            'Activer la fenetre de l'application Access
            My.Component.ApplicationManager.Activate()

            ' Test que la base est ouverte
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace		
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            ' The False argument is passed straight through to IsInEditMode; its meaning is set by
            ' that method.
            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Compares the live table against the names recorded in InitComplete. It depends on
            ' InitComplete having filled initFieldTable.
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), initFieldTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Checks the report against the articles table by name, so both resource names must
            ' refer to the same pair that Init's database contains.
            result = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If


            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace				
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            'Terminer la trace				
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_pretest_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace	
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw errExc
        End Try
        'Terminer la trace	
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the user's work. Every graded outcome returns Ok, and the verdict travels only in
    ''' result.Message, plus Score on full success. Exceptions are the only way to end without a
    ''' verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Replaces whatever the caller passed ByRef, so each outcome starts from a new Result.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            'Traitement et/ou controle pour le test d'une unité
            If CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"))) = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Threading.Thread.Sleep(500) 'on attend 0.5 seconde le temps que la requete filter soit prise en compte dans le report (sinon bug sur certaines machines)


            Dim report1 As Report
            Dim filter As String
            ' The Reports collection holds only open reports, which the state check above has
            ' confirmed for this one.
            report1 = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"))

            ' Normalizes the filter so that small differences in spelling still match. For
            ' example, "[Field1] = True" loses its brackets, has its spacing around "=" collapsed
            ' and is lowercased, giving "field1=true". A leading or trailing space is trimmed
            ' first.
            filter = report1.Filter.Trim.Replace("[", "").Replace("]", "").Replace(" = ", "=").Replace("= ", "=").Replace(" =", "=").ToLower
            'Filter correct
            If filter <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower & "=true" And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower & "=-1" And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower & "=true" And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower & "=-1" And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower & "=true" And filter <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower & "=-1" Or report1.FilterOnLoad = False Then
                ' Reached when the normalized filter matches none of the nine accepted forms,
                ' which are each of the three names alone, with "=true" or with "=-1", or when
                ' FilterOnLoad is False. The And operators bind before Or, so either condition
                ' alone leads here.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Sous filtre activé
            If report1.FilterOn = False Then
                ' Reached when the filter text is acceptable but FilterOn is False, meaning the
                ' filter is defined but not applied.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the report is open, its filter matches, and both FilterOnLoad and
            ' FilterOn are True.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            'Terminer la trace				
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_test_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace	
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw errExc
        End Try
        ' Marks the full-score outcome in the trace. The earlier branches pass their own message
        ' key instead.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up in a fixed order: restore database settings, close the working file, close other
    ''' files, restore user settings, close files in the working folder, and run the final tasks. A
    ''' non-Ok result from CommonTasks skips all of these.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Creation d'une variable Result du type AssignedUnit.ReadyState
            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            'Verification de la variable Result du type AssignedUnit.ReadyState
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Verification si la variable Result du type AssignedUnit.ReadyState est egale a AssignedUnit.ReadyState.EnuReadyState.Ko
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only the None state triggers this extra close of the working folder's files.
                    ' Any other non-Ok state goes straight to returning result.
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Terminer la trace
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        ' A failed close takes priority over the CommonTasks result.
                        Return closeResult
                    End If
                End If

                'Terminer la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Returns CommonTasks' own state, after the extra close when the state was None.
                Return result
            End If

            'Faire un restorewarn ...(qui contient tout ce qui concerne 'les preferences du user' et 'RestoreRegistryValues')
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Fermeture du fichier de votre unite :
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'Traitement supplémentaire après fermeture des autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles()
            ' A non-Ok result here stops the phase before the user settings are restored.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            'Restaure les parametres initiaux de l'utilisateur executant lunite
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Fermeture des fichiers jalralor.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Checked after RestoreParamUser, so a failure here still leaves the user's settings
            ' restored.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Terminer la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            'Executer des taches de fin speciale
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException
            'Terminer la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim errExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            errExc.ErrorNumber = enuExceptionNumber.AU1x8506_testcomplete_error
            Trace.TraceError("Error : " & errExc.ToString)
            'Terminer la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw errExc
        End Try
        'Terminer la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after every cleanup step, so the base class's state is returned last.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private Function"

    ''' <summary>
    ''' Counts how many sections, starting at index 0, can be read in a row from the named open
    ''' report, up to a limit of 9. Each successful read raises i, and the first failing index
    ''' throws into the Catch, which returns i at that point. For example, if sections 0 to 2 exist
    ''' and 3 does not, the result is 3. It also returns 0 when the report lookup itself throws,
    ''' since i is 0 then.
    ''' </summary>
    Private Function countSections(ByVal nameReport As String) As Integer
        TraceHelp.DebutTrace(Me.GetType().ToString(), "countSections")
        Dim i As Integer
        Try
            Dim report As Report
            report = My.Component.ApplicationManager.Application.Reports.Item(nameReport)
            i = 0
            Do
                Dim eachSection As Section
                ' The section is read only so that a missing index throws; the variable itself is
                ' not used afterwards.
                eachSection = report.Section(i)
                i = i + 1
            Loop While i < 9
            TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
            Return i
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
            Return i
        End Try
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' One code per lifecycle phase, assigned to ErrorNumber when that phase wraps an unexpected
    ''' exception, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8506_preinit_error = 74685600
        AU1x8506_init_error = 74685601
        AU1x8506_initcomplete_error = 74685602
        AU1x8506_pretest_error = 74685603
        AU1x8506_test_error = 74685604
        AU1x8506_testcomplete_error = 74685605
    End Enum

#End Region

End Class
