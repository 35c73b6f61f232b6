' Runs one Word exercise through the assessment lifecycle. It prepares a user folder, copies a
' source document into it and opens it, checks that the user left a single well-formed three-row
' table, scores the edit, and then restores settings and closes files. The base class calls the
' phases in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. Each phase traces its
' start and end, and the phases that call ReadyState-returning helpers hand back the first non-Ok
' state at once. State flows through two fields: userParameters is captured in PreInit and
' restored in TestComplete, while document is opened in Init, checked in PreTest, read in Test and
' cleared when Test ends.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.Drawing
Imports System.Web
Imports System.Windows.Forms

''' <summary>
''' Both fields keep their values between lifecycle calls, so one instance has to receive the whole
''' phase sequence for the saved parameters and the opened document to be available where later
''' phases read them.
''' </summary>
Friend Class AU3x8504
    Inherits AssignedUnitModel

#Region "Variables privées"

    'Variable propre aux versions Utilisateur.
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by Documents.Open in Init and passed to the PreTest helpers; Test's Finally resets it to
    ''' Nothing on every exit path, so TestComplete and the helpers it calls never receive this
    ''' reference.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#End Region

#Region "Exceptions Number"

    ''' <summary>
    ''' Each phase and each private check has its own number. A number is put in ErrorNumber only
    ''' when an unexpected exception is wrapped, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8504_PreInit_Error = 74521695
        AU3x8504_Init_Error = 74521696
        AU3x8504_InitComplete_Error = 74521697
        AU3x8504_PreTest_Error = 74521698
        AU3x8504_Test_Error = 74521699
        AU3x8504_TestComplete_Error = 74521700
        AU3x8504_isTableOk504_Error = 74521701
        AU3x8504_isColumn4Deleted_Error = 74521702
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' pioPaths is an inherited field; DirectCast raises InvalidCastException if it holds
            ' another type rather than converting it. PreInit, Init, PreTest and TestComplete all
            ' reach their folders through this property.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'Effectuer différentes opérations communes relatives à l'action PreInit.
            '----------------------------------------------------------------
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A failed validation returns before anything is deleted or saved, so the user folder
            ' is emptied only for a valid application and userParameters stays unset on that path.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Nettoyage du répertoire de l'utilisateur
            '----------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources, False))

            'Effectuer différentes opérations communes relatives à l'action PreInit.
            '----------------------------------------------------------------
            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarder les paramètres de l'utilisateur.
            '--------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch webException As WindowsApplicationException
            ' An exception already of this type carries its own error number, so it is rethrown
            ' unchanged with only the trace closed; wrapping it again would replace that number
            ' with the PreInit one.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' that is tagged with this phase's number, logged through Trace.TraceError and then
            ' thrown. The same pattern ends every lifecycle phase and private check in this class.
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_PreInit_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw webException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Control reaches the base implementation only after every step has succeeded, and its
        ' ReadyState becomes the result of the phase.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside the Try so that the Finally block can clear it whether the copy
        ' succeeded or threw.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            'Copier les ressources du projet dans un répertoire temporaire utilisateur.
            '--------------------------------------------------------------------------
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos

            'Définir les dossiers source et cible.
            '-------------------------------------
            folderInfos.SourceFolder = Paths.SourceFilePath
            ' The same working folder is later passed to CloseAllFilesInJalralorFolders in
            ' TestComplete, so files copied here are among those closed there.
            folderInfos.DestinationFolder = Paths.WorkingFolder(MyBase.Resources)

            ' The copy renames File_SourceName_1 to File_DestinationName_1. That destination name
            ' is looked up again to open the file below and to locate it in PreTest, so all three
            ' lookups must resolve to the same file name.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Ouverture du document Utilisateur.
            '----------------------------------
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Makes the freshly opened file Word's active document; PreTest later passes this same
            ' reference to IsDocumentActive.
            document.Activate()

            'Gestion des vues utilisateurs : Affichage, vues à désactiver ou à activer ...
            '-----------------------------------------------------------------------------
            My.Component.Init.ManageInitialView(Paths)

            'Sauvegarde des paramètres spécifiques au document.
            '--------------------------------------------------
            My.Component.Init.SaveParamDocument(userParameters)

            'Effectuer différentes opérations communes relatives à l'action Init.
            '--------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' The message text is the same as in InitComplete, so only ErrorNumber tells the two
            ' phases apart in the log.
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_Init_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw webException
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Unlike PreInit, no helper result is checked here; only an exception stops Init before
        ' the base call.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' Nothing class-specific runs in this phase; it only traces and returns the base result.
        Try
        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_InitComplete_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw webException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'Effectuer différentes opérations communes relatives à l'action PreTest.
            '----------------------------------------------------------------------
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' The same guard follows every check below: a non-Ok state is returned at once. Later
            ' checks therefore run only on a document that passed the earlier ones, and
            ' MyBase.PreTest is reached only when all of them pass.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Activer l'application.
            '----------------------
            My.Component.ApplicationManager.Activate()

            'Récupérer le document actif.
            '----------------------------
            readyState = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que le document actif est bien le document Utilisateur.
            '---------------------------------------------------------------
            readyState = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que l'affichage est valide.
            '------------------------------------
            readyState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier la présence des marque-pages obligatoires.
            '---------------------------------------------------
            readyState = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01", "s01"})
            ' Both e01 and s01 must exist for the document to be accepted. The bookmarks s02 to
            ' s04 are checked later in Test instead, so a missing one lowers the score rather than
            ' blocking the test.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que le nombre de tableaux est de 1 et que le tableau est valide.
            '-------------------------------------------------------------------------
            readyState = Me.isTableOk504(Me.Resources, document)

            ' isTableOk504 is the last gate: only a document with exactly one three-row table
            ' whose first three columns can be read reaches Test, which relies on this to index
            ' Tables(1) without checking it.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_PreTest_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw webException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' result is replaced by a fresh Result on entry, so any value the caller passed in is
    ''' discarded. In every path that does not throw, the returned ReadyState is Ok; pass or fail is
    ''' carried only by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            'Vérifier que le tableau possède 3 colonnes.
            '-------------------------------------------
            If (document.Tables(1).Range.Columns.Count <> 3) Then
                ' Example: a table left with 4 columns gives Score 0 and a message whose #1
                ' placeholder becomes 4. The count here comes from Range.Columns, not from
                ' Tables(1).Columns as in isTableOk504.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", document.Tables(1).Range.Columns.Count.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Returning Ok rather than a failure state makes a wrong answer a graded result,
                ' not an error; the Finally below still runs.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier que la 4 ème colonne a été correctement effacée.
            '--------------------------------------------------------
            If Not isColumn4Deleted(document) Then
                ' Reached only with exactly 3 columns, so this message covers a table of the right
                ' width whose s02, s03 or s04 bookmark has gone.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 needs both conditions: exactly 3 columns and all three bookmarks s02, s03
            ' and s04 present.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_Test_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw webException
        Finally
            ' Runs on every exit, including the two early returns and thrown exceptions, so the
            ' document reference is dropped once grading ends.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete."

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'Effectuer différentes opérations communes relatives à l'action TestComplete.
            '---------------------------------------------------------------------------
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' Any non-Ok state from the common tasks skips all restoring and closing below, so
            ' userParameters is not restored on that path.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing files in the working folder and the user
                ' folder. A failure there returns its own state; otherwise the original non-Ok
                ' state is returned. Every other non-Ok state returns directly, with files left
                ' open.
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer tous les fichiers dans les dossiers Utilisateur et Jalralor.
                    '--------------------------------------------------------------
                    Dim readyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyBase.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If readyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Restaurer les paramètres spécifiques au document.
            '------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Refermer le document Utilisateur.
            '--------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer les autres fichiers Ouverts.
            '-----------------------------------
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The steps undo Init and PreInit in reverse order: document parameters are restored
            ' while the working file is still open, before CloseWorkingFile. A failing
            ' CloseOtherFiles returns here, before RestoreUserParameters, so the user's settings
            ' stay unrestored on that path.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Restaurer les paramètres de l'utilisateur.
            '------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Nettoyage du répertoire de l'utilisateur
            '----------------------------------------
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyBase.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' The same closing helper as in the None branch runs on the same two folders, now as
            ' the last step before FinalTasks.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Effectuer différentes opérations communes relatives à l'action TestComplete.
            '---------------------------------------------------------------------------
            readyState = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' FinalTasks runs only after every earlier step returned Ok. Its non-Ok state is
            ' passed back; otherwise the base TestComplete result is returned.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_TestComplete_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw webException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes privées."
    'Spécifique à cette assigned Unit.
    Private Function isTableOk504(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim messageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString(), "isTableOk504")

        Try

            ' This one warning content, built from General_Message_D with an OK button and an
            ' exclamation icon, goes with every restart result this check returns, so the user
            ' sees the same message whatever the cause.
            messageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent
            messageBoxContent.Message = resources.GetStringValue("General_Message_D")
            messageBoxContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
            messageBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            messageBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

            'Vérifier que le nombre de tableaux est de 1.
            '--------------------------------------------
            If document.Tables.Count <> 1 Then
                ' Zero tables and two or more tables both fail here, before Tables(1) is touched.
                TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If
            'Vérifier que le nombre de lignes est de 3 et que toutes les lignes ont le même nombre de cellules.
            '--------------------------------------------------------------------------------------------------

            If (document.Tables(1).Rows.Count <> 3) Or (document.Tables(1).Range.Cells.Count <> document.Tables(1).Columns.Count * document.Tables(1).Rows.Count) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk504", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End If

            ' Reading Columns(1) to Columns(3) is only a probe; objVerif is never used. Word
            ' raises an error when the index exceeds the column count or when the table has mixed
            ' cell widths. The inner Catch turns that error into the restart result instead of the
            ' wrapped isTableOk504 error. For example, a uniform 3 by 2 table passes the cell
            ' count but fails at Columns(3).
            Try
                For intIndex As Integer = 1 To 3
                    Dim objVerif As Microsoft.Office.Interop.Word.Column = document.Tables(1).Columns(intIndex)
                Next
            Catch ex As Exception
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBoxContent)
            End Try

            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk504", "Ok")
            ' Ok here means one table, three rows, equal cell counts per row and three readable
            ' columns, but not that the width is exactly 3.
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk504")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk504 du point : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_isTableOk504_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isTableOk504")
            Throw webException
        Finally

        End Try

    End Function

    'Spécifique à cette assigned Unit.
    Private Function isColumn4Deleted(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        ' Called from Test only after the 3-column check has passed, with the document that Test
        ' is grading.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "isColumn4Deleted")

        Try
            ' Or evaluates all three Exists calls, and Exists looks bookmarks up only by name. The
            ' result is False if any of s02, s03 or s04 is missing and True only when all three
            ' exist; where they sit in the table is not examined.
            If Not document.Bookmarks.Exists("s02") Or Not document.Bookmarks.Exists("s03") Or _
                Not document.Bookmarks.Exists("s04") Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "ColumnDeletedOK", "False")
                Return False
            End If
            TraceHelp.FinTrace(Me.GetType.ToString(), "isColumn4Deleted", "True")
            Return True

        Catch webException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "isColumn4Deleted")
            Throw
        Catch ex As Exception
            Dim webException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ColumnDeletedOK du point : " & Me.GetType.ToString(), ex)
            webException.ErrorNumber = enuExceptionNumber.AU3x8504_isColumn4Deleted_Error
            Trace.TraceError("Error : " & webException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "isColumn4Deleted")
            Throw webException
        End Try

    End Function
#End Region


End Class
