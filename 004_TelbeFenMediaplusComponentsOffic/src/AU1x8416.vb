' Grades one Access exercise by running the assigned-unit lifecycle phases, handing most of the
' work to shared My.Component helpers. PreInit empties the working folder and saves parameters,
' Init copies the exercise database there and opens it, and InitComplete opens the report in
' design view and records the table's field names. PreTest checks that the database, table,
' report, header section and label are present and in the expected state, Test scores the label,
' and TestComplete restores the saved parameters and closes files. The field list and the saved
' parameters are state carried between phases, so InitComplete must run before PreTest and PreInit
' before TestComplete. Each phase wraps unexpected exceptions in a WindowsApplicationException
' carrying its own error number.
Option Explicit On

Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Overrides the six phase methods of AssignedUnitModel. On success, every override except Test
''' ends by returning the base-class result for the same phase, so the base class still has the last
''' word on the state.
''' </summary>
Friend Class AU1x8416
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser and handed to FinalTasks there.
    ''' TestComplete later reads it through RestoreParamDatabase and RestoreParamUser. The same
    ''' instance must live across all phases for the restore to see what was saved.
    ''' </summary>
    Dim savedUserParameters As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Used in PreInit to empty the working folder and in InitComplete to read the table's field
    ''' names.
    ''' </summary>
    Dim commonTools As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common
    Dim dialogBoxTools As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Replaced in InitComplete by the field names of the Var_Table table, taken before the learner
    ''' works on it. PreTest passes it to FieldTableOK as the baseline, so InitComplete must have
    ''' run for that comparison to use the original fields.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ' -----------------------------------------------------------------------
    ' Numéros d'erreur de l'AU
    ' -----------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first member has an explicit value and Visual Basic numbers the rest
        ''' consecutively: init_error is 74685523, initcomplete_error 74685524, pretest_error
        ''' 74685525, test_error 74685526 and testcomplete_error 74685527. Each phase's generic
        ''' catch block stamps its own value on the wrapped exception.
        ''' </summary>
        AU1x8416_preinit_error = 74685522
        AU1x8416_init_error
        AU1x8416_initcomplete_error
        AU1x8416_pretest_error
        AU1x8416_test_error
        AU1x8416_testcomplete_error
    End Enum
    ' -----------------------------------------------------------------------
    ' GUID - must have different GUIDs for different functions
    ' -----------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Forwards to pioPaths. The class reads WorkingFolder and SourceFilePath from it and indexes
    ''' it by resource key, as in Paths("File_DestinationName_1").
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ' -----------------------------------------------------------------------
    ' Sub Name : PreInit
    ' Purpose  : first step of the initialisation. 
    ' -----------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        ' The AU initialisation and the application check can each end the phase early, before the
        ' working folder is emptied or any parameter is saved. After them, the folder is emptied
        ' so that Init's copy starts clean, and the parameters are saved before CommonTasks runs
        ' and before FinalTasks receives the saved set.
        Try
            'Initialisation de l'AU
            Dim stateAU As ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned unchanged rather than thrown. The end trace is written
            ' first because this exit skips the one at the bottom of the method. Every phase below
            ' repeats this pattern.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return stateAU
            End If

            'Verification si Broadcast Message avant ouverture component
            stateAU = My.Component.PreInit.IsValidApplication()
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return stateAU
            End If

            'Vide le Folder Working
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Save les parametres utilisateur
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)

            'Appel de la méthode commonTasks existante (COMPONENT.VB)
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des paramètres utilisateur
            My.Component.PreInit.SaveParamUser(savedUserParameters)

            'Appel de la méthode finalTasks existante (COMPONENT.VB)
            My.Component.PreInit.FinalTasks(savedUserParameters)
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own error number. Only other exception types are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception so its details survive. The
            ' wrapper is tagged with preinit_error (74685522) and logged before it is thrown.
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_preinit_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw windowsAppEx
        End Try
        ' Reached only when both checks returned Ok and no step threw.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        'retourne Ok
        Return MyBase.PreInit()
    End Function
    ' -----------------------------------------------------------------------
    ' Sub Name : Init
    ' Purpose  : this step is tasked to initialize the objects
    ' -----------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside the Try so the Finally block can clear it whichever way the method
        ' exits.
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Appel de la méthode commonTasks existante (COMPONENT.VB)
            Dim stateAU As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Returning here happens before any file is copied or opened.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return stateAU
            End If

            ' Récupération et renseignement de l'objet FolderInfo
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' Ajout d'objets de type FileInfos à la collection
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Exactly one file pair is registered. File_SourceName_1 in SourceFilePath is copied
            ' to File_DestinationName_1 in the working folder that PreInit emptied, and that copy
            ' is then opened as the current database. PreTest and TestComplete use
            ' Paths("File_DestinationName_1"), the working copy, rather than the source file.
            folderInfos.FileInfosList.Add(fileInfos)
            ' Copie des fichiers de la collection vers le dossier de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Ouvre la base de données d'exercices
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            ' Tâches communes à effectuer
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Tagged with init_error (74685523).
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_init_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw windowsAppEx
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        'retourne Ok
        Return MyBase.Init()
    End Function
    ' -----------------------------------------------------------------------
    ' Sub Name : InitComplete
    ' Purpose  : this step is tasked to complete the initialisation and prepare the exercice
    ' -----------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Appel de la méthode commonTasks existante (COMPONENT.VB)
            Dim stateAU As ReadyState = My.Component.InitComplete.CommonTasks()
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return stateAU
            End If

            'Ouvre le report contenant l'erreur
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' With True, SelectObject selects the report in the database window before it is
            ' opened in design view. The report is left open, and PreTest later requires it to be
            ' open and active.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign)

            'Récupère les champs de la table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' By this point initFieldTable holds the table's field names as captured before the
            ' learner's edits. FinalTasks runs only after that baseline exists.
            stateAU = My.Component.InitComplete.FinalTasks()
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return stateAU
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's, so the error number initcomplete_error
            ' (74685524) is what tells the two phases apart.
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_initcomplete_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw windowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        'retourne Ok
        Return MyBase.InitComplete()
    End Function

    ' -----------------------------------------------------------------------
    ' Sub Name : PreTest
    ' Purpose  : this step is tasked to start the grading. 
    ' -----------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' A chain of checks that stops at the first non-Ok state and returns it. The database
        ' comes first, then the objects, their state, the report source, the section and label,
        ' and finally the fields, so an earlier failure hides any later one.
        Try
            ' Appel de la méthode commonTasks existante (COMPONENT.VB)
            Dim stateAU As ReadyState = My.Component.PreTest.CommonTasks()
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'Active Access
            My.Component.ApplicationManager.Activate()

            'Vérifie si la base de données est ouverte dans Access
            stateAU = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' The expected database is the working copy made in Init, not the original source
            ' file.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'Vérifie si l'objet existe dans Access
            stateAU = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            ' The table must exist before the report checks, and before SourceReportOK and
            ' FieldTableOK, which both take its name.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            'Vérifie si l'objet existe dans Access
            stateAU = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'Vérifie si l'objet est ouvert
            stateAU = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            ' Existence of the report is checked first, then that it is open and, below, that it
            ' is the active object.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'vérifie si l'objet est actif
            stateAU = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'Vérifie si l'exercice est en mode edition
            stateAU = My.Component.PreTest.IsInEditMode(False)
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            'Vérifie si la bonne vue de la table et du report est active
            stateAU = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            ' The table's mode is checked before the report's, and each stops the chain on its
            ' own.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            stateAU = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If

            ' Vérifie la source du report
            stateAU = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' Checks that the report is bound to the Var_Table table.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            'Vérifie si la section existe dans Access
            stateAU = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acHeader)
            ' The header section is checked before the label inside it. Test reads the label from
            ' this same section.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            'Vérifie si le controle existe dans Access
            stateAU = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acHeader, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), AcControlType.acLabel)
            ' Test later fetches this same label by Var_LabelName from the header section's
            ' Controls.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            'Vérifie que le Label a bien été modifié ?
            stateAU = My.Component.PreTest.TextLabelOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 1, My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), My.Component.Resources.AuResources.GetStringValue("Var_LabelText"))
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If
            'Verifie si aucun champ n'a été renommé ou un nouveau champ ajouter ou supprimer
            stateAU = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table's current fields with the names captured in InitComplete.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If


            'tâches communes de la phase après l'initialisation
            stateAU = My.Component.PreTest.FinalTasks()
            ' Runs only once every check above has returned Ok.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return stateAU
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_pretest_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw windowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        'retourne Ok
        Return MyBase.PreTest
    End Function
    ' -----------------------------------------------------------------------
    ' Sub Name : Test
    ' Purpose  : this step is tasked to grade the entire exercice
    ' -----------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Declared before the Try so that Finally can drop the reference on every exit path.
        Dim objLabel As Microsoft.Office.Interop.Access.Label = Nothing
        ' A fresh Result replaces the caller's ByRef value before anything else, even if the
        ' lookup below throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Access's Reports collection lists only open reports, and PreTest has already
            ' required this report to be open and active with the label present in its header.
            objLabel = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AcSection.acHeader).Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName"))
            ' Two checks in sequence decide the grade. A wrong answer still returns an Ok state
            ' because the outcome travels in result, not in the ReadyState. For example, a caption
            ' of " Total" starts with a space, so it gets Html_Response_A and Score is not set
            ' here.
            If objLabel.Caption.StartsWith(" ") Then
                'Mauvaise réponse : On retourne un message d'erreur
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the caption has no leading space. Any TextAlign other than 2, for
            ' example 1, gets Html_Response_SRF, again without setting Score.
            If objLabel.TextAlign <> 2 Then
                'Mauvaise réponse : On retourne un message d'erreur
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Only this path sets Score: the caption has no leading space and TextAlign equals
                ' 2, so the learner gets 100 and the well-done message.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_test_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw windowsAppEx
        Finally
            objLabel = Nothing
        End Try
        'le point est marqué le test est terminé
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Ok is returned for a full pass here as well as for the two early wrong-answer exits.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ' -----------------------------------------------------------------------
    ' Sub Name : TestComplete
    ' Purpose  : last step is used to clean up
    ' -----------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        ' Restores the saved parameters and closes files in a fixed order. Database parameters are
        ' restored first, then the working file and other open files are closed, then user
        ' parameters are restored and the working folder's files are closed. Any failing step
        ' returns before the steps after it.
        Try
            ' Appel de la méthode CommonTasks existante (COMPONENT.VB)
            Dim stateAU As ReadyState = My.Component.TestComplete.CommonTasks()
            'si le test a échoué
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'ReadyState = ReadyState.Error (fonctionnement normal car l'apprenant a eu une erreur)
                'Sinon échec réel
                If stateAU.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Only a None state still tries to close the working folder's files. If that
                    ' close fails, its own state is returned in place of the CommonTasks state.
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                ' For every non-Ok state, none of the steps below runs, so parameters saved in
                ' PreInit are not restored on this path.
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return stateAU
            End If
            'restore project Parameters.
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)

            'Ferme Les fichiers ouvert par l'AU dans Access
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)


            'fermeture des fichiers qui sont ouverts pendant l'execution de l'AU
            stateAU = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before RestoreParamUser, leaving user parameters unrestored,
            ' and before the working-folder close and finalTasks.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return stateAU
            End If

            'restore user Parameters.
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)

            'Ferme les fichiers du dossier de travail
            stateAU = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' This close of the working folder runs only after both restores. Its failure skips
            ' finalTasks.
            If stateAU.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return stateAU
            End If

            'tâches finales. 
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Tagged with testcomplete_error (74685527).
            Dim windowsAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            windowsAppEx.ErrorNumber = enuExceptionNumber.AU1x8416_testcomplete_error
            Trace.TraceError("Error : " & windowsAppEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw windowsAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when every state-returning step gave Ok.
        Return MyBase.TestComplete()
    End Function
End Class
