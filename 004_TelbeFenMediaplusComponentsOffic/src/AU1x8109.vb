' Runs one Access exercise through the plug-in's phase methods. PreInit saves user and registry
' settings and empties the working folder. Init copies a source database there and opens the copy.
' InitComplete opens the exercise table and records its field names and record count. PreTest
' checks the user's environment before Test scores the table's content, and TestComplete restores
' settings and closes and clears files. State passes between phases through fields: userParameters
' goes from PreInit to TestComplete, and initFieldTable and countRecord go from InitComplete to
' PreTest. Each phase returns the first non-Ok helper state it checks and wraps other failures in
' a WindowsApplicationException carrying a phase-specific number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My.Component
Imports AccessInterop = Microsoft.Office.Interop.Access

''' <summary>
''' Each phase method overrides AssignedUnitModel. When no checked state fails, it returns the base
''' class's result for that phase, not the last helper state.
''' </summary>
Class AU1x8109
    Inherits AssignedUnitModel

#Region "Struct"
    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, then handed back in TestComplete
    ''' to RestoreParamDatabase and RestoreParamUser. The same instance must live across all phases
    ''' for the restore to see the saved values.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Used to empty the working folder in PreInit and to read the table's field names in
    ''' InitComplete.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Used only by TestComplete to close an open Find/Replace dialog; PreTest creates its own
    ''' local DialogBox instead.
    ''' </summary>
    Private dialogbox As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
#End Region

#Region "Variables"
    ''' <summary>
    ''' Field names read in InitComplete and passed to FieldTableOK in PreTest, so the check runs
    ''' against the table as it was when first opened.
    ''' </summary>
    Private initFieldTable As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.MyListOfString
    ''' <summary>
    ''' Record count read from the table definition in InitComplete and passed to
    ''' PreTest.CountRecord; it stays 0 if InitComplete has not run.
    ''' </summary>
    Private countRecord As Integer = 0
    ''' <summary>
    ''' Set at the start of PreTest when a Find/Replace dialog was open, so that dialog can be
    ''' reopened after CommonTasks and activation.
    ''' </summary>
    Private findDialog As Boolean = False
    Private isBddOpen As Boolean = False
#End Region
#Region "Enumerations"
    ''' <summary>
    ''' Error numbers for wrapped exceptions, one per phase plus FindText. Each later member counts
    ''' up by one, so init_error is 74685260 and findtext_error is 74685265.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8109_preinit_error = 74685259
        AU1x8109_init_error
        AU1x8109_initcomplete_error
        AU1x8109_pretest_error
        AU1x8109_test_error
        AU1x8109_testcomplete_error
        AU1x8109_findtext_error
    End Enum
#End Region

#Region "Initialisations"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so callers get the Access component's Paths type. The getter casts
    ''' the base field pioPaths and throws InvalidCastException if that field holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each step runs only after the previous checked state was Ok: initialize from Resources,
    ''' validate the application, empty the working folder, then save settings into userParameters.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim state As ReadyState

        Try
            state = My.Component.PreInit.initAU(Me.Resources)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Clears the working folder before Init copies the database into it.
            common.emptyTheFolder(Paths.WorkingFolder)

            ' The results of these four calls are not checked, so a failure here only shows up as
            ' an exception.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
               "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_preinit_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checked states were Ok.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the working folder
    ''' under the name File_DestinationName_1. The user then works on that copy, never on the source
    ''' file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'L'ordre des appels a donc une grande importance
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim state As ReadyState
        Dim files As FileInfos

        Try
            state = My.Component.Init.CommonTasks(AuResources)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            Dim folderInfos As New FolderInfos With {
                    .SourceFolder = Paths.SourceFilePath,      'Definition du dossier source
                    .DestinationFolder = Paths.WorkingFolder}  'Definition du dossier destination
            files = New FileInfos(AuResources.GetStringValue("File_SourceName_1"),
                                      AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(files)  'Ajout dans la collection de fichiers a copier
            FileSystem.FileCopy(folderInfos, False)  'CopyFile

            ' The path is looked up in Paths by the same key that named the destination file
            ' above, so this opens the copy just made.
            ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            'exécution des tâches de fin d'initialisation
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_init_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e

        Finally
            ' Drops the local reference whether the copy succeeded or threw.
            files = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Brings the exercise table in front of the user and captures the baseline PreTest compares
    ''' against: its field names and its record count.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim state As ReadyState

        Try
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' Selecting the table in the navigation pane and then opening it in normal view for
            ' editing leaves it as the active datasheet. PreTest checks that datasheet and Test
            ' searches it.
            ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acTable, AuResources.GetStringValue("Var_Table"), True)
            ApplicationManager.Application.DoCmd.OpenTable(AuResources.GetStringValue("Var_Table"), AccessInterop.AcView.acViewNormal, AccessInterop.AcOpenDataMode.acEdit)
            initFieldTable = common.getFields(AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            '################# insertion des tâches spécifiques à l'assigned unit
            countRecord = ApplicationManager.Application.CurrentDb.TableDefs(AuResources.GetStringValue("Var_Table")).RecordCount

            '################# Fin des tâches spécifiques à l'assigned unit

            'exécution des tâches de fin d'initialisation
            state = My.Component.InitComplete.FinalTasks()
            ' Unlike Init, InitComplete checks the FinalTasks state and returns it when it is not
            ' Ok.
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
               "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_initcomplete_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks before grading. The first state that is not Ok is returned and
    ''' the later checks are skipped, so the order decides which problem is reported first.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim state As ReadyState
        Dim dialog As New TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.DialogBox
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' A Find/Replace dialog left open is closed before CommonTasks and activation, then
            ' reopened afterwards through the ReplaceDialog command.
            findDialog = dialog.hasFindReplaceDialogBoxOpened(ApplicationManager.getProcess.MainWindowHandle)
            If findDialog Then dialog.CloseFindReplaceDialogBox(ApplicationManager.getProcess.MainWindowHandle)
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ApplicationManager.Activate()
            ' Reached only when CommonTasks returned Ok; if it returned earlier, the dialog stays
            ' closed.
            If findDialog Then ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")

            'exécution des tâches de prétest
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectExist(AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectOpened(AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectActivated(AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Requires datasheet view, which Test relies on when it reads Screen.ActiveDatasheet.
            state = My.Component.PreTest.isTableViewOk(AuResources.GetStringValue("Var_Table"), AccessInterop.AcCurrentView.acCurViewDatasheet)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FieldTableOK(AuResources.GetStringValue("Var_Table"), initFieldTable)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.CountRecord(AuResources.GetStringValue("Var_Table"), countRecord)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            '################# insertion des tâches spécifiques à l'assigned unit
            '################# Fin des tâches spécifiques à l'assigned unit

            'exécution des tâches de fin de prétest
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
               "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_pretest_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check in the chain was Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Produces four failing outcomes, each returned as Ok with a message. They are: the
    ''' Var_FieldAdress column hidden (A), the starting text still present (SRF), the ending text
    ''' absent (C), or the ending text with the wrong spacing (D). Score is set to 100 only when
    ''' none of them applies.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim ret As String = String.Empty
        Dim comment As String = String.Empty
        ' The Result is created before the Try, so the caller holds one even when an exception
        ' follows.
        result = New AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The control named by Var_FieldAdress must be a TextBox, or the cast throws and is
            ' wrapped as test_error. A hidden column ends the test before any search.
            If CType(ApplicationManager.Application.Screen.ActiveDatasheet.Controls(AuResources.GetStringValue("Var_FieldAdress")), AccessInterop.TextBox).ColumnHidden Then
                result.Message = AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(enuReadyState.Ok)
            Else
                ' Searches every field of every record, matching anywhere in the value, ignoring
                ' case and using formatted values. Passing Missing leaves the last argument at its
                ' default.
                ApplicationManager.Application.DoCmd.FindRecord(AuResources.GetStringValue("Var_TextInit"),
                                                               AccessInterop.AcFindMatch.acAnywhere,
                                                               False, AccessInterop.AcSearchDirection.acSearchAll,
                                                               True, AccessInterop.AcFindField.acAll,
                                                               System.Reflection.Missing.Value)
                ' The active control's value is checked because it may not hold a match when
                ' FindRecord finds nothing. The lowercased comparison mirrors the case-insensitive
                ' search: with Var_TextInit "abc", a value "xABCy" counts as found.
                If CType(ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, AccessInterop.TextBox).Value.ToString.ToLower.IndexOf(AuResources.GetStringValue("Var_TextInit").ToLower) <> -1 Then
                    ' SelTop is the number of the topmost selected record, so #1 in the message
                    ' points the user at the record that still holds the starting text.
                    result.Message = AuResources.GetStringValue("Html_Response_SRF").Replace("#1", ApplicationManager.Application.Screen.ActiveDatasheet.SelTop.ToString)
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New ReadyState(enuReadyState.Ok)
                Else
                    ApplicationManager.Application.DoCmd.FindRecord(AuResources.GetStringValue("Var_TextEnd"),
                                       AccessInterop.AcFindMatch.acAnywhere,
                                       False, AccessInterop.AcSearchDirection.acSearchAll,
                                       True, AccessInterop.AcFindField.acAll,
                                       System.Reflection.Missing.Value)
                    ' The value is lowercased once here; FindText then compares it against
                    ' lowercased search strings.
                    comment = CType(ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, AccessInterop.TextBox).Value.ToString.ToLower
                    If comment.IndexOf(AuResources.GetStringValue("Var_TextEnd").ToLower) = -1 Then
                        result.Message = AuResources.GetStringValue("Html_Response_C")
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New ReadyState(enuReadyState.Ok)
                    Else
                        ' CBool needs Var_SpaceBefore and Var_SpaceAfter to be "True", "False" or
                        ' numeric text. Any other value throws and is wrapped as test_error.
                        If FindText(comment, CBool(AuResources.GetStringValue("Var_SpaceBefore")), CBool(AuResources.GetStringValue("Var_SpaceAfter"))) = False Then
                            result.Message = AuResources.GetStringValue("Html_Response_D")
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New ReadyState(enuReadyState.Ok)
                        End If
                    End If
                End If
            End If

            ' Reached only when the ending text was found with the spacing that FindText accepts.
            result.Score = 100
            result.Message = AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
               "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_test_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' After closing any Find/Replace dialog, a failed CommonTasks leads only to clearing the
    ''' working folder, and only when its state is None. Otherwise the steps run in this order:
    ''' restore database settings, close files, restore user settings, clear the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim state As ReadyState

        Try
            If dialogbox.hasFindReplaceDialogBoxOpened(ApplicationManager.getProcess.MainWindowHandle) Then dialogbox.CloseFindReplaceDialogBox(ApplicationManager.getProcess.MainWindowHandle)
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> enuReadyState.Ok Then
                'exécution des tâches de fin de testcomplete
                If state.ReadyState = enuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    If closeState.ReadyState <> enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'b) Restauration des paramètres de la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'c) Fermeture de tous les fichiers liés à l'AU Actif
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            'd) Fermeture de tous les fichiers non liés à l'AU Actif
            '    Attention, la fermeture d'un fichier ne peut s'effectuer si il est utilisé par l'utilisateur' car cela provoque la fermeture de 
            '    l'application

            state = My.Component.TestComplete.CloseOtherFiles()
            ' CloseOtherFiles is the only step before folder clearing whose state is checked; the
            ' results of RestoreParamDatabase and CloseWorkingFile are not.
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'e) Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)


            'f) Suppression des fichiers du dossier de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' The finalTasks result is not checked; the base TestComplete result is what the
            ' caller receives.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException(
               "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_testcomplete_error)
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Fonctions Privées"

    ''' <summary>
    ''' Checks the spacing around the ending text in a value Test has already lowercased. A True
    ''' flag asks for a space on that side, and a False flag forbids one. With both flags True,
    ''' "word " and " word" must each appear somewhere, not necessarily around the same occurrence.
    ''' </summary>
    Private Function FindText(ByVal textEnd As String, ByVal spaceBefore As Boolean, ByVal spaceAfter As Boolean) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
        Try
            If spaceBefore And spaceAfter Then
                If textEnd.IndexOf((AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 And textEnd.IndexOf((" " & AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                Else
                    Return False
                End If
            Else
                ' With at most one flag set, the side before the word is judged first. A wanted
                ' space that is found returns True, and a forbidden space that is found returns
                ' False, without checking the other side. Example with Var_TextEnd "end",
                ' spaceBefore False and spaceAfter True: "x end y" returns False here, even though
                ' a space follows.
                If spaceBefore Then
                    If textEnd.IndexOf((" " & AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return True
                    End If
                Else
                    If textEnd.IndexOf((" " & AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return False
                    End If
                End If

                ' Reached only when no space was found before the word. Example with spaceBefore
                ' False and spaceAfter True: "xend y" returns True. With spaceBefore True and
                ' spaceAfter False, "theend now" returns False.
                If spaceAfter Then
                    If textEnd.IndexOf((AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return True
                    End If
                Else
                    If textEnd.IndexOf((AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return False
                    End If
                End If
            End If
            ' No space sits next to the word: right only when no space was asked for.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText", (Not (spaceBefore Or spaceAfter)).ToString)
            ' Example: with both flags False, "theend." returns True; with only spaceBefore True,
            ' the same text returns False.
            Return Not (spaceBefore Or spaceAfter)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw

        Catch ex As Exception
            ' The wrapped exception carries findtext_error. Test's handler then rethrows it
            ' unchanged, because it is already a WindowsApplicationException.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la fonction FindText du point 109",
              ex)
            ex2.ErrorNumber = CInt(enuExceptionNumber.AU1x8109_findtext_error)
            Trace.TraceError("Error : " & ex2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw ex2
        End Try

    End Function

#End Region
End Class
