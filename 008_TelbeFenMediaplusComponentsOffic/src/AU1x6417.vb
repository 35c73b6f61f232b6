' Runs one graded exercise on a Microsoft Access database through the plugin's life cycle.
' PreInit, Init and InitComplete prepare a working copy of the database and open the report in
' design view. PreTest checks that the student's environment can be tested, Test grades one line
' control in the report, and TestComplete restores settings and closes files. Each phase hands its
' work to the matching My.Component helper and stops at the first step that is not Ok, returning
' that step's ReadyState. The userParameters field carries saved settings from PreInit to
' TestComplete, and initFieldTable carries the table's field list from InitComplete to PreTest, so
' the phases must run in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU1x6417
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, and read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser. The same instance must live between those phases
    ''' so the restore sees what was saved.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Field names of the exercise table, captured in InitComplete before the student edits
    ''' anything. PreTest passes them to FieldTableOK as the reference list.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' One error number per phase, set on wrapped exceptions so that a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6417_PreInit_Error = 44507153
        AU1x6417_Init_Error = 44507154
        AU1x6417_InitComplete_Error = 44507155
        AU1x6417_PreTest_Error = 44507156
        AU1x6417_Test_Error = 44507157
        AU1x6417_TestComplete_Error = 44507158
    End Enum

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Propriété Paths surchargée pour obtenir les bonnes informations spécifiques de l'UA
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base Paths with a version typed as Component.Paths, which gives
            ' access to WorkingFolder, SourceFilePath and Item. The getter casts the base field
            ' pioPaths, so an object of an incompatible type there raises an InvalidCastException
            ' on first use.
            Return CType(pioPaths, Component.Paths)
        End Get

        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Méthodes à surcharger pour traiter l'unité d'assignation"

    ''' <summary>
    ''' La méthode PreInit est appelée pendant l’initialisation de l’unité d’assignation. Elle permet l’initialisation de module
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Every way out of this method, whether an early return, a rethrow or a wrapped throw,
        ' calls FinTrace first so that each DebutTrace has a matching end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim tmpResult As ReadyState

            'Initialisation de l'AU
            tmpResult = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from initAU ends PreInit at once and is returned as is, so the
            ' working folder is not emptied and no settings are saved.
            If tmpResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpResult
            End If
            'verifier la validité de l'environement
            tmpResult = My.Component.PreInit.IsValidApplication()
            ' A failing IsValidApplication check also returns before anything is changed on disk
            ' or saved.
            If tmpResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return tmpResult
            End If
            'Vider le repertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)
            'sauvegarder le répertoire courant 
            '   - Nom de base (nom de la base en cours d'utilisation), supprime les autre bases
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' The save calls around this one store into userParameters what TestComplete later
            ' restores. None of these return values is checked, so only an exception stops this
            ' sequence.
            My.Component.PreInit.CommonTasks()
            '   - Sauvegarder les paramètres d'accès json
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions that are already WindowsApplicationException are rethrown as they are,
            ' keeping their own error number and stack, instead of being wrapped again.
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Any other exception becomes the inner exception of a WindowsApplicationException
            ' tagged with the PreInit number. It is logged through Trace before being thrown.
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_PreInit_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw tmpWaEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base implementation supplies the final
        ' ReadyState.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' La méthode Init est appelée pendant l’initialisation de l’unité d’assignation.
    ''' Elle permet l’initialisation du module, cette fois une fois que tout les modules auront réalisé l'initialisation. 
    ''' Cela permet donc à cette méthode de contacter les autres modules durant cette phase d'initialisation (utile pour les communications inter-modules). 
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim tmpObjFileInfos As FileInfos
        Dim tmpObjFoldersInfos As FolderInfos
        Try
            Dim tmpReadyState As ReadyState
            'Initialisation de l'AU
            tmpReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' CommonTasks receives the exercise resources. A non-Ok state returns before anything
            ' is copied, so the working folder stays as PreInit left it.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return tmpReadyState
            End If

            'Déclaration des dossiers à copier
            tmpObjFoldersInfos = New FolderInfos

            ' The copy goes from the exercise's source folder into the working folder that PreInit
            ' emptied, so the student works on a fresh copy.
            tmpObjFoldersInfos.SourceFolder = Paths.SourceFilePath
            tmpObjFoldersInfos.DestinationFolder = Paths.WorkingFolder

            'Déclaration du fichier à copier
            tmpObjFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file is declared, named by the resource keys File_SourceName_1 and
            ' File_DestinationName_1. The destination key is then passed to Paths.Item to open the
            ' copy, check it in PreTest and close it in TestComplete.
            tmpObjFoldersInfos.FileInfosList.Add(tmpObjFileInfos)

            'Copie du contenu
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(tmpObjFoldersInfos, False)

            'Ouverture de la base de donnée
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' At this point the copied database is open in Access without exclusive access (the
            ' False argument) and with an empty password. The FinalTasks result is not checked.
            My.Component.Init.FinalTasks()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_Init_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw tmpWaEx

        Finally
            ' Clearing the locals in Finally only drops the references; it undoes nothing that was
            ' copied.
            tmpObjFileInfos = Nothing
            tmpObjFoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' La méthode InitComplete est appelé à la fin de l'initialisation de l'UA. A ce stade l'application et le document sont ouvert, 
    ''' cette méthode peut donc servir à placer l'UA en fonction de règles de conception spécifiques.
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim tmpReadyState As ReadyState
            'Initialisation de l'AU
            tmpReadyState = My.Component.InitComplete.CommonTasks()
            ' A non-Ok state from CommonTasks returns before the report is opened, so PreTest will
            ' later find no open report.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If
            ' The report is selected and then opened in design view, which leaves it as the active
            ' object. PreTest later requires this: the report must be opened, activated and in a
            ' valid mode.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            ' The table's field names are read now, while the table is still as copied, so PreTest
            ' can compare the student's table against this snapshot.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Unlike in Init, the FinalTasks state is checked here, and a non-Ok value returns
            ' before the base InitComplete runs.
            tmpReadyState = My.Component.InitComplete.FinalTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return tmpReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_InitComplete_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw tmpWaEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' La méthode PreTest est appelé lorsque l’élève pointe le bouton « effectuer le test ».
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function PreTest() As ReadyState
        ' The checks run in a fixed order, from coarse to fine. First the database must be open
        ' and the table and report must exist. Then the report must be opened and active, the edit
        ' mode and the views must be valid, the report source must be right, and the section,
        ' control and table fields must be present. The first non-Ok state is returned and the
        ' later checks are skipped, so the student sees only the earliest problem.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim tmpReadyState As ReadyState
            'Initialisation de l'AU
            tmpReadyState = My.Component.PreTest.CommonTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            'Afficher l'application en avant
            My.Component.ApplicationManager.Activate()
            'Vérifier si la base a bien été ouverte.
            tmpReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' IsDatabaseOpened gets the same path key used to open the copy in Init, so it checks
            ' the student's working database and not the source file.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            'Vérifier si la table existe.
            tmpReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)

            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            tmpReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' The report must be open, not merely exist, because Test reads it through
            ' Application.Reports, and in Access that collection holds only open reports.
            tmpReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' Activation is checked after opening because an open report is not necessarily the
            ' active object.
            tmpReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            'Check si on est bien en design mode
            tmpReadyState = My.Component.PreTest.IsInEditMode(False)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            'Check si on est bien dans le bon mode pour la table et le rapport
            tmpReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            tmpReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            ' SourceReportOK receives both the report name and the table name, so it checks the
            ' report against the exercise table and not against some other source.
            tmpReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            'Vérifier si la Section du rapport existe
            tmpReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
            ' The group level 1 header must exist before its control is checked, because Test
            ' reads the line from that section.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If
            'Vérifier si le controle partie section existe
            tmpReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), Microsoft.Office.Interop.Access.AcControlType.acLine)
            ' The named control must exist in that header and be a line. Test reads it as a Line
            ' and uses BorderWidth and BorderColor, so this check stops Test from running on a
            ' missing control or one of the wrong kind.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            'CheckTable Column
            tmpReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' initFieldTable comes from InitComplete. If InitComplete did not fill it, this
            ' compares against the fresh list the field was created with.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

            tmpReadyState = My.Component.PreTest.FinalTasks()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return tmpReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_PreTest_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw tmpWaEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks passed; the base PreTest supplies the returned state.
        Return MyBase.PreTest()
    End Function



    ''' <summary>
    ''' La méthode Test est appelée lorsque l’élève pointe le bouton « effectuer le test ».
    ''' Cette méthode est à surcharger pour la vérification du travail de l’élève. 
    ''' Le résultat de la vérification sera paramétré dans les propriétés « Score » et « Message ».
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim theReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim theSection As Microsoft.Office.Interop.Access.Section = Nothing
        Dim theLine As Microsoft.Office.Interop.Access.Line = Nothing

        ' result is replaced by a new Result on entry, so any value the caller passed in is
        ' discarded. Score is set only on full success.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Reports.Item finds the report by name only if it is open, which PreTest made sure
            ' of. The section and the control are looked up exactly as PreTest checked them.
            theReport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            theSection = theReport.Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header)
            theLine = theSection.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName"))

            ' The first failing rule decides the grade. A width other than 2 gives Html_Response_A
            ' whatever the color, and width 2 with color 0 gives Html_Response_B. For example,
            ' width 3 with color 255 gives A, width 2 with color 0 gives B, and width 2 with color
            ' 255 scores 100.
            If (theLine.BorderWidth <> 2) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed rule still returns Ok. The ReadyState only reports that grading ran,
                ' the outcome is in result.Message, and Score keeps whatever the new Result holds.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If theLine.BorderColor = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            'Indique que le test est OK
            result.Score = 100
            ' Both rules passed, so the full score and the standard success message from the
            ' resources are set.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_Test_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw tmpWaEx

        Finally
            ' The COM references are dropped in Finally, so this happens on success, on an early
            ' return and on an exception alike.
            theReport = Nothing
            theSection = Nothing
            theLine = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The base Test is not called here, unlike the base methods of the other phases.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' La méthode TestComplete est appeléd lorsque l’élève pointe le bouton « effectuer le test »
    ''' </summary>
    ''' <returns>Retourne un ReadyState</returns>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim tmpReadyState As ReadyState
            'Initialisation de l'AU
            tmpReadyState = My.Component.TestComplete.CommonTasks()

            ' A non-Ok state from CommonTasks skips all restoring. Only when that state is None
            ' are the files in the working folder closed first. If that close fails, its state is
            ' returned instead of the CommonTasks state.
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Le test n'est pas réussi donc on peut fermer tous les fichiers
                If tmpReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim result As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' Database settings are restored before the working file is closed, and user settings
            ' after the other files are closed. Both come from the userParameters filled in
            ' PreInit, so skipping PreInit leaves nothing meaningful to restore.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' The return value of CloseWorkingFile is not checked, while CloseOtherFiles can still
            ' stop the sequence before the user settings are restored.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            tmpReadyState = My.Component.TestComplete.CloseOtherFiles()
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Closing everything in the working folder comes last, after the user settings are
            ' restored, and a failure here skips finalTasks.
            tmpReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If tmpReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return tmpReadyState
            End If

            ' finalTasks receives the working folder, and its result is not checked.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim tmpWaEx As WindowsApplicationException
            tmpWaEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            tmpWaEx.ErrorNumber = enuExceptionNumber.AU1x6417_TestComplete_Error
            Trace.TraceError("Error : " + tmpWaEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw tmpWaEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every restore and close step succeeded; the base TestComplete supplies
        ' the returned state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
