' Runs one graded Access exercise through the staged lifecycle inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit prepares the environment
' and passes userParameters to the save helpers. Init copies the source database into the working
' folder and opens the copy. InitComplete opens the report in design view and snapshots the
' table's field names. PreTest checks the open database against that snapshot, Test grades the
' report header, and TestComplete hands the same userParameters to the restore helpers and closes
' files. Every stage wraps foreign exceptions with its own error number, and every stage but Test
' returns a helper's non-Ok ReadyState as soon as it appears.
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports msaccess = Microsoft.Office.Interop.Access

Friend Class AU1x8405
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is passed to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit,
    ''' then to RestoreParamDatabase and RestoreParamUser in TestComplete. Replacing it between
    ''' stages would hand the restore calls a different object from the one the save calls received.
    ''' </summary>
    Private userParameters As New Office.V2016.Access.AssignedUnits.Tools.UserParameters
    Private common As New Office.V2016.Access.AssignedUnits.Tools.Common
    Private dialogbox As New Office.V2016.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the table's field names. PreTest
    ''' passes it to FieldTableOK, so if InitComplete has not run, the comparison uses the empty
    ''' list created here.
    ''' </summary>
    Private initFieldTable As New Office.V2016.Access.AssignedUnits.Tools.MyListOfString

    ''' <summary>
    ''' Each catch-all block below stamps its stage's member onto the wrapping exception. Members
    ''' after the first take consecutive values, each one above the previous. Inserting a member
    ''' therefore shifts the number of every member that follows it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8405_preinit_error = &H4739C0F
        AU1x8405_init_error
        AU1x8405_initcomplete_error
        AU1x8405_pretest_error
        AU1x8405_test_error
        AU1x8405_testcomplete_error
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim result As New System.Guid

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths as the Access-specific Paths type. DirectCast throws
    ''' InvalidCastException if the stored object is of another type. The file uses it both for
    ''' folder properties and, through its default indexer, with the key "File_DestinationName_1".
    ''' </summary>
    Protected Property Paths() As Office.V2016.Access.Component.Paths
        Get
            Return DirectCast(pioPaths, Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal value As Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Interface implementation "

    ''' <summary>
    ''' Validates resources and the installed application before touching anything, then empties the
    ''' working folder so Init copies into a clean folder. It then runs the save and common helpers
    ''' in a fixed order. The base class result is returned only when both checks returned Ok and no
    ''' exception occurred.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' tâches spécifiques à l'unité logicielle
            Dim retour As ReadyState
            retour = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is returned unchanged so the caller sees the helper's own reason.
            ' FinTrace is called before each early return so every DebutTrace stays paired.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If
'--- Vérifie si la version d'Access est trouvée en utilisant Regedit
            retour = My.Component.PreInit.IsValidApplication()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If
            '' tâches communes
            common.emptyTheFolder(Paths.WorkingFolder)
            '' tâches spécifiques
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown with Throw, keeping its stack, instead of being wrapped again.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. This stage's number is set on it, it is logged through
            ' Trace.TraceError, and then it is thrown. The other stages repeat this pattern with
            ' their own numbers and messages.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_preinit_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above succeeded, so the stage's final state comes from the
        ' base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder and opens the copy in Access. files is
    ''' declared outside the Try so the Finally block can clear it on every exit path.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim files As Client.Plugin.Base.Component.FileInfos

        Try
            ' tâches spécifiques à l'unité logicielle
            Dim retour As ReadyState

            retour = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retour
            End If

            ' -- Copie le fichier source dans le répertoire de travail -------------------
            Dim folders As New Client.Plugin.Base.Component.FolderInfos
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths.WorkingFolder
            ' The source and destination names are read from resources. The key
            ' "File_DestinationName_1" is also used to index Paths when the copy is opened here,
            ' checked in PreTest and closed in TestComplete, so these keys must stay in step.
            files = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(files)
            ' The copy must finish before OpenCurrentDatabase below, which opens the destination
            ' file rather than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folders, False)

            ' Ouvre le fichier en mode édition
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

            ' tâches communes
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_init_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc

        Finally
            ' The Finally block runs on success, on the early return and on either exception path.
            files = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the starting state of the opened database before testing begins. The report is
    ''' opened in design view, and the table's field names are captured as the baseline that PreTest
    ''' later compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' tâches spécifiques à l'unité logicielle
' --- Controle qu'il n'y a pas de spceific tâches
            Dim retour As ReadyState

            retour = My.Component.InitComplete.CommonTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If
            '-- Enrigeste l'état de la base de référence pour que les possibles changements soient bien pris en comptes dans l'état --------------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(msaccess.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' The report is selected first and then opened with acViewDesign, so it is open in
            ' design view when PreTest's open, activation and mode checks run against it.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcView.acViewDesign)

            ' Overwrites the empty list created at construction with the field list returned by
            ' getFields for the table named in resources. This snapshot is taken here so PreTest
            ' compares against the fields present before the test phase.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' tâches communes
            retour = My.Component.InitComplete.FinalTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_initcomplete_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Acts as an ordered gate: each check returns at the first non-Ok state, so only one reason is
    ''' reported. For example, a missing report is reported by isObjectExist before any check of its
    ''' open state, its sections or its footer is made.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' tâches communes
            Dim retour As ReadyState
            retour = My.Component.PreTest.CommonTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            ' Redonne le focus à l'application Access ................................................................
            My.Component.ApplicationManager.Activate()

            '' tâches spécifiques
' --- Controle que la base ouverte est bien la base stagiaire -------------------------
            retour = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            '---- Vérifie si les objets requis sont dans la base -------------------------------
            retour = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), msaccess.AcObjectType.acTable)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            retour = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            retour = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            ' --- Verifie si le mode editeur est désactivé ----------------------------------------------------------
            retour = My.Component.PreTest.IsInEditMode(False)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If


            '--- Vérifie The Data Mode Etat Update/browse/none
            retour = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), msaccess.AcObjectType.acTable)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            retour = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcObjectType.acReport)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            ' Vérifie si le rapport est conforme
            retour = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            ' vérification du nombre de session
            retour = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If
            ' --- Vérifie si le modèle a été remplacé ------------------------------------------------
            retour = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), msaccess.AcSection.acFooter)
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If


            ' vérification du nombre de champs
            retour = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' FieldTableOK receives the snapshot taken in InitComplete, so the table's current
            ' fields are judged against their starting state rather than a fixed list.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            ' tâches communes
            retour = My.Component.PreTest.FinalTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_pretest_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' All checks passed, so the base class decides the returned state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced with a fresh Result before the Try, so the caller's object is replaced
    ''' even when an exception follows. Grading is carried in result, and the returned ReadyState is
    ''' Ok on all three outcomes. Any header text box gives Html_Response_B; otherwise no label
    ''' matching Var_Text gives Html_Response_SRF; otherwise the score is 100. For example, with a
    ''' header label captioned "Title" and Var_Text "title", and no text box, the score is 100.
    ''' Adding one text box to that header yields Html_Response_B instead.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rpt As msaccess.Report = Nothing
        Dim labelFound As Boolean = False
        Dim textBoxFound As Boolean = False

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' ... La récupèration des objets actifs (provenant d'Access) est nécéssaire  pour ......
' ... des problemes avec l'objet Instancié Report proveniant de FOrms (protégé) et pas de Report
            rpt = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))

            ' ... Faire une boucle sur tous les contrôles de l'en-tête
            For imp As Integer = 0 To rpt.Section(msaccess.AcSection.acHeader).Controls.Count - 1
                ' The loop never exits early, so both flags reflect the whole header section and
                ' not just the first match.
                If common.getControlType(rpt.Section(msaccess.AcSection.acHeader).Controls(imp)) = msaccess.AcControlType.acLabel Then
                    ' Both the caption and the expected text are lowercased, so the comparison
                    ' ignores case.
                    If CType(rpt.Section(msaccess.AcSection.acHeader).Controls(imp), msaccess.Label).Caption.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Text").ToLower Then
                        labelFound = True
                    End If

                End If
                ' This is a separate If rather than an ElseIf, so each control is tested for both
                ' types independently.
                If common.getControlType(rpt.Section(msaccess.AcSection.acHeader).Controls(imp)) = msaccess.AcControlType.acTextBox Then
                    textBoxFound = True
                End If

            Next

' ... si une zone de texte est trouvée on ne teste pas l'objet label
            If textBoxFound Then
                ' The text box check comes before the label check, so a text box overrides a
                ' correctly captioned label.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If Not labelFound Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is the only path that sets Score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_test_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc

        Finally
            ' The local report reference is dropped on every exit, including both exception paths.
            rpt = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other stages, Test does not defer to the base class and returns Ok directly.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Undoes what the earlier stages set up. It hands userParameters to the restore helpers,
    ''' closes the working file and any other files, and closes everything still open in the working
    ''' folder before the final tasks. Any non-Ok step stops the sequence, leaving the later restore
    ''' and close steps unrun.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' tâches communes
            Dim retour As ReadyState
            retour = My.Component.TestComplete.CommonTasks()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a None state from CommonTasks still triggers closing files in the working
                ' folder. A failure of that close is returned in place of CommonTasks's state,
                ' while any other non-Ok state is returned without closing anything.
                If retour.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim retourClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If retourClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return retourClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            ' Restaure les anciennes valeurs de registre remises par défaut
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

' --- Fermure du fichier de travail -------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' A non-Ok result here returns before RestoreParamUser and the folder-wide close, so
            ' those steps are skipped on that path.
            retour = My.Component.TestComplete.CloseOtherFiles()
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            'restaure les anciennes valeurs de registre remises par défaut
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' ferme tous les fichiers ouverts du dossier JALRALOR
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The same folder-wide close also runs in the None branch above, so both paths close
            ' files in the working folder.
            If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            ' tâches communes
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU1x8405_testcomplete_error
            Trace.TraceError("Error : " & exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Every cleanup step succeeded, so the base class decides the returned state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
