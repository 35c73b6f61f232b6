' Runs one graded Access exercise through the plug-in life cycle. PreInit checks the host
' application, empties the working folder and saves the registry and user settings into
' userParameters. Init copies the exercise database into the working folder and opens it.
' InitComplete opens the table named by the Var_Table resource and records its field list and
' record count. PreTest runs a chain of state checks against that record, Test reads the user's
' edits and writes a message and score into the result, and TestComplete restores the saved
' settings and closes the files. The phases share userParameters, initFieldTable, countRecord and
' Paths, so they must run in that order; each stops at the first helper whose state is not Ok,
' lets WindowsApplicationException pass unchanged and wraps any other exception with its own
' number from enuExceptionNumber.
#Region " Commentaires "

#End Region

#Region " Options "
Option Strict On
Option Explicit On
#End Region

#Region " Imports "
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports System.Reflection
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
#End Region

''' <summary>
''' The class body is split over three declarations: this one holds the phases and FindText, and the
''' two Partial parts below add the error-number enum and the fields that carry state from one phase
''' to the next.
''' </summary>
Friend Class AU1x6109
    Inherits AssignedUnitModel

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Views the inherited pioPaths field as the Access component's Paths type. CType throws
    ''' InvalidCastException if pioPaths holds an object of another type, which every phase would
    ''' then report as its own wrapped error. The phases read WorkingFolder, SourceFilePath and the
    ''' path stored under the key File_DestinationName_1 from it.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Variables "

#End Region

#Region " Méthodes "
#Region " Constructeur "
#End Region


#Region " Methodes du Cycle "

    ''' <summary>
    ''' Prepares the machine before any file is copied. The two checks must pass before the working
    ''' folder is touched or any setting is saved, so a failed check leaves the folder and the
    ''' registry as they were.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myErrorNumber As enuExceptionNumber

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try



            ' initAU receives the unit's Resources and runs first; when it returns a state other
            ' than Ok, that state goes back to the caller unchanged and no later step in this
            ' method runs.
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources) 'Lancement de la fonction d'initialisation
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            ' Runs only after initAU succeeded, so the application check can rely on whatever
            ' initAU set up.
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The folder is emptied here, before Init copies the exercise database into it, so
            ' files left in that folder by an earlier run are removed before the new copy arrives.
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des paramètres Base et Utilisateur
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            ' SaveParamUser writes into the same userParameters instance that SaveRegistryValues
            ' filled; TestComplete later hands this instance to RestoreParamDatabase and
            ' RestoreParamUser, so it must live for the whole run.
            My.Component.PreInit.SaveParamUser(userParameters)

            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as it is and only the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number and logged through
            ' System.Diagnostics.Trace before it is thrown, so callers only ever see
            ' WindowsApplicationException from this method.
            myErrorNumber = enuExceptionNumber.AU1x6109_PreInit_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step ran without an exception and both checks returned Ok; the
        ' final state then comes from the base class.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the exercise database from the source folder into the working folder that PreInit
    ''' emptied, then opens the copy in Access.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myErrorNumber As enuExceptionNumber
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try
            '//INIT_BEGIN
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' The common tasks receive the unit's resource set; a state other than Ok stops the
            ' copy before any file is touched.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If


            ' FolderInfos pairs the source folder with the working folder and FileInfos adds one
            ' file whose source and destination names come from the resources, so FileCopy copies
            ' exactly that one file.
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            ' The database opened is the one found under File_DestinationName_1, the same key used
            ' for the copied file's destination name. The second argument False opens it
            ' non-exclusively, and the third passes an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_Init_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            ' Runs on success and on failure alike, so the two local descriptors are released even
            ' when the copy or the open throws.
            fileInfos = Nothing
            folderInfos = Nothing
            '//INIT_END
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the copy and the open succeeded; the base class supplies the final
        ' state.
        Return MyBase.Init
    End Function

    'initComplete est appelé après exécution du cycle
    'Toutes les classes ont été créées et initialisées
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Dim myErrorNumber As enuExceptionNumber
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Opens the exercise table and takes the baseline that PreTest compares against. This
            ' has to run after Init has opened the copied database.
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            'Ouverture de table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' Opens the table in normal (datasheet) view with edit data mode, the view PreTest
            ' later requires through isTableViewOk.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Recupere tous les champs de la table dans un dictionnaire
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Comptage des records dans Table
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            ' initFieldTable and countRecord have just been taken from the open table. If this
            ' phase stops early, PreTest compares against the empty list and the zero they hold
            ' from construction.
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_InitComplete_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Checks that Access is in the state Test needs, returning the first state that is not Ok. A
    ''' Find or Replace dialog found open at the start is closed before the checks.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim myErrorNumber As enuExceptionNumber
        Dim dialogbox As New DialogBox

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '***********************************************************************************
            ' Voyant les messages dans la reprise si une boite de dialogue de recherche
            ' ou de remplacement est ouverte, on la ferme
            ' et on la remet à la fin du traitement
            '***********************************************************************************
            findDialog = dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            ' findDialog keeps the result of the detection, so the reopening below depends on what
            ' was found at the start of this call.
            If (findDialog) Then
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Access is brought to the front before the dialog command. If CommonTasks returned
            ' early above, this point is never reached and the closed dialog stays closed.
            My.Component.ApplicationManager.Activate()
            'Ouverture de la boite de dialogue de recherche
            If (findDialog) Then
                ' The command reopened is always the one named ReplaceDialog, whatever kind of
                ' dialog hasFindReplaceDialogBoxOpened found.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ReplaceDialog")
            End If

            ' From here the checks go from the database down to the table: opened, existing, open,
            ' active, not in edit mode, in a valid mode and in datasheet view. Each returns at the
            ' first failure, so a later check only runs once the earlier ones hold.
            state = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Test reads Screen.ActiveDatasheet, so the table must be shown as a datasheet before
            ' Test runs.
            state = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'L utilisateur ne doit pas avoir supprimé de champ dans la table
            'Comparaison du Dictionnaire initFieldTable fait dans init avec le dictionnaire final
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' A missing field gives a state other than Ok here, and Test is not reached with a
            ' changed table structure.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'L utilisateur ne doit pas avoir supprimé de record dans la NotesFrais table
            state = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Only after all the checks above returned Ok do the final tasks run.
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_PreTest_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Grades the user's edits. Every graded outcome, pass or fail, returns an Ok state; the grade
    ''' is in result.Message and result.Score. A failing check writes one message and returns at
    ''' once, so the message names only the first check that failed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim textAdress As String = String.Empty
        Dim textEnd As String = String.Empty
        Dim myErrorNumber As enuExceptionNumber

        ' result is replaced on entry, so any object the caller passed in is dropped and the score
        ' keeps the new object's default unless every check passes.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            '***********************************************************************************
            ' Controle si les champs objets supplémentaires ont étés addés
            '***********************************************************************************
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls(My.Component.Resources.AuResources.GetStringValue("Var_FieldAdress")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden = True Then
                ' A hidden column for the control named by Var_FieldAdress gives message A. The
                ' CType to TextBox throws InvalidCastException if that control is of another type,
                ' which becomes a Test_Error wrapper.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '***********************************************************************************
            ' Vérification de le texte "Text" a été effacé
            '***********************************************************************************

            My.Component.ApplicationManager.Application.DoCmd.FindRecord(My.Component.Resources.AuResources.GetStringValue("Var_TextInit"), Microsoft.Office.Interop.Access.AcFindMatch.acAnywhere, False, Microsoft.Office.Interop.Access.AcSearchDirection.acSearchAll, True, Microsoft.Office.Interop.Access.AcFindField.acAll, Missing.Value)
            ' FindRecord searched all fields with match case False and match anywhere. The active
            ' cell's value is lower-cased so that the IndexOf below, which uses the lower-cased
            ' resource text, also ignores case.
            textAdress = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower

            If textAdress.IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_TextInit").ToLower) <> -1 Then
                ' SelTop gives the number of the current record, which replaces the #1 placeholder
                ' in message B so the message points at the record still holding the text.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B").Replace("#1", My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '***********************************************************************************
            ' Controle si la fin du texte dans l'adresse a été renseignée AVEC les espaces
            '***********************************************************************************
            My.Component.ApplicationManager.Application.DoCmd.FindRecord(My.Component.Resources.AuResources.GetStringValue("Var_TextEnd"), Microsoft.Office.Interop.Access.AcFindMatch.acAnywhere, False, Microsoft.Office.Interop.Access.AcSearchDirection.acSearchAll, True, Microsoft.Office.Interop.Access.AcFindField.acAll, Missing.Value)
            textEnd = CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.ActiveControl, Microsoft.Office.Interop.Access.TextBox).Value.ToString.ToLower

            ' The word named by Var_TextEnd must appear in the cell found. If it does,
            ' Var_SpaceBefore and Var_SpaceAfter are converted with CType to Boolean, so they must
            ' hold text such as True or False; any other text throws InvalidCastException.
            If textEnd.IndexOf(My.Component.Resources.AuResources.GetStringValue("Var_TextEnd").ToLower) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                '******************************************************************************************
                ' Controle sur les espaces avant et après le mot d'arrêt
                '******************************************************************************************

                If FindText(textEnd, CType(My.Component.Resources.AuResources.GetStringValue("Var_SpaceBefore"), Boolean), CType(My.Component.Resources.AuResources.GetStringValue("Var_SpaceAfter"), Boolean)) = False Then
                    ' FindText returned False, so the spaces around the word do not match the rule
                    ' set by the two resources, and message D is returned.
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


            End If
            '*******************************************************************************
            'Si tous les points sont bons, le panel s'affiche en vert.
            '*******************************************************************************
            result.Score = 100
            ' The only path that sets a score; all earlier returns leave Score at the default of
            ' the new Result.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_Test_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The Ok state here means the test ran, not that it passed; the pass is the score of 100
        ' set above.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes what the earlier phases set up: restores the saved settings and closes the working
    ''' and other files. Unlike PreTest, it closes an open Find or Replace dialog without reopening
    ''' it.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim myErrorNumber As enuExceptionNumber
        Dim dialogbox As New DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        '***********************************************************************************
        ' Voyant les messages dans la reprise si une boite de dialogue de recherche
        ' ou de remplacement est ouverte, on la ferme
        ' et on la remet à la fin du traitement
        '***********************************************************************************
        Try
            If dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the working folder are still closed;
                ' if that close fails, its state is returned in place of the None state, otherwise
                ' the None state is returned.
                If state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' Database settings are restored while the working database is still open, since
            ' CloseWorkingFile only runs on the next line.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' User settings are restored only after CloseOtherFiles returned Ok; a failure there
            ' returns before this line, and the saved user settings are not restored.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' Runs last, after every file in the working folder has been closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_TestComplete_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Checks the spaces around the Var_TextEnd word in the cell text that Test has already
    ''' lower-cased; only the patterns are lower-cased here, so the caller must pass lower-case
    ''' text. With the word stop and spaceBefore True, spaceAfter False, a cell holding a stop.
    ''' gives True, while a stop. with no leading space, as in astop., gives False.
    ''' </summary>
    Private Function FindText(ByVal textEnd As String, ByVal spaceBefore As Boolean, ByVal spaceAfter As Boolean) As Boolean
        Dim myErrorNumber As enuExceptionNumber

        TraceHelp.DebutTrace(Me.GetType.ToString, "FindText")
        Try
            If spaceBefore = True And spaceAfter = True Then
                ' Both spaces asked for: both patterns must occur, but they may match different
                ' occurrences. For a b stop c, both stop followed by a space and a space followed
                ' by stop occur, giving True; for a stop, only the leading space matches, giving
                ' False.
                If textEnd.IndexOf((My.Component.Resources.AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 And textEnd.IndexOf((" " & My.Component.Resources.AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                    Return True
                Else
                    Return False
                End If
            Else
                'ici avec ou sans espace avant.mot
                If spaceBefore = True Then
                    'mot + espace avant
                    If textEnd.IndexOf((" " & My.Component.Resources.AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                        ' Only a leading space asked for: a leading space gives True at once,
                        ' whatever follows the word.
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return True
                    End If
                Else
                    'Sinon
                    If textEnd.IndexOf((" " & My.Component.Resources.AuResources.GetStringValue("Var_TextEnd")).ToLower) <> -1 Then
                        ' No leading space asked for: one found before the word gives False at
                        ' once, even when a trailing space was asked for.
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return False
                    End If
                End If
                'ici avec ou sans espace après le mot
                If spaceAfter = True Then
                    'mot + espace à la fin
                    If textEnd.IndexOf((My.Component.Resources.AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                        ' Reached only when no leading space was found: with a trailing space
                        ' asked for, stop b gives True here.
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return True
                    End If
                Else
                    'Sinon
                    If textEnd.IndexOf((My.Component.Resources.AuResources.GetStringValue("Var_TextEnd") & " ").ToLower) <> -1 Then
                        ' Neither space asked for: a trailing space also gives False, so only text
                        ' with no space on either side of the word passes.
                        TraceHelp.FinTrace(Me.GetType.ToString, "FindText", "True")
                        Return False
                    End If
                End If
            End If
            ' Reached when no space sits next to the word: right only when no space was asked for.
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText", (Not (spaceBefore Or spaceAfter)).ToString)
            Return Not (spaceBefore Or spaceAfter)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw
        Catch ex As Exception
            myErrorNumber = enuExceptionNumber.AU1x6109_FindText_Error
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction FindText du point 109", ex)
            newEx.ErrorNumber = myErrorNumber
            System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "FindText")
            Throw newEx
        End Try

    End Function

#End Region
#End Region

End Class


#Region " Constantes "

#End Region

#Region " Enumerations "
Partial Friend Class AU1x6109
    ''' <summary>
    ''' Numbers placed on the WindowsApplicationException wrapper that each method throws for an
    ''' unexpected exception. The values are consecutive, one for each of the six phases and one for
    ''' FindText.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6109_PreInit_Error = 44506865
        AU1x6109_Init_Error = 44506866
        AU1x6109_InitComplete_Error = 44506867
        AU1x6109_PreTest_Error = 44506868
        AU1x6109_Test_Error = 44506869
        AU1x6109_TestComplete_Error = 44506870
        AU1x6109_FindText_Error = 44506871
    End Enum
End Class

#End Region

#Region " Structures "

#End Region

#Region " Variables "
Partial Friend Class AU1x6109
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and handed back by
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Provides the folder emptying used in PreInit and the field list taken in InitComplete.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Field list of the exercise table, replaced in InitComplete and compared by FieldTableOK in
    ''' PreTest.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Record count of the table, set in InitComplete and checked by CountRecord in PreTest; it
    ''' stays 0 until InitComplete sets it.
    ''' </summary>
    Private countRecord As Integer = 0
    ''' <summary>
    ''' Set in PreTest before CommonTasks runs and read later in the same call to decide whether the
    ''' Replace dialog is reopened.
    ''' </summary>
    Private findDialog As Boolean = False
    Private isBddOpen As Boolean = False

End Class

#End Region
