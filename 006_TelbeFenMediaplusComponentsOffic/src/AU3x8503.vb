' Grades a Word table exercise through the plugin lifecycle overrides, which the code expects to
' run in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit validates the
' application, empties the working folder and saves the user's settings. Init copies the source
' file into the working folder, opens and activates the copy, and records document settings.
' PreTest refuses to grade until the document, view, bookmarks and table shape are right. Test
' scores 0 or 100 from cells of the first table, and TestComplete restores settings and closes
' files. userParameters and document carry state between phases, and each phase wraps unexpected
' exceptions with its own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports word = Microsoft.Office.Interop.Word

Partial Friend Class AU3x8503
    Inherits AssignedUnitModel

    'Declaration Enumerations
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each value tags the WindowsApplicationException raised by the method of the same name,
        ''' so a logged error number shows which phase failed.
        ''' </summary>
        AU3x8503_PreInit_Error = 74521687
        AU3x8503_Init_Error = 74521688
        AU3x8503_InitComplete_Error = 74521689
        AU3x8503_PreTest_Error = 74521690
        AU3x8503_Test_Error = 74521691
        AU3x8503_TestComplete_Error = 74521692
        AU3x8503_IsInsertionOK_Error = 74521693
        AU3x8503_isTableOK503_Error = 74521694
    End Enum

    'Declaration Variables
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Opened in Init and checked by PreTest. Test replaces it with the application's active
    ''' document and sets it to Nothing in its Finally block, so it no longer holds the document
    ''' once Test has run.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


    'Declaration Accesseurs
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property


    'Déclaration Accesseurs
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' pioPaths is declared in another part of this partial class; Paths only reads and
            ' writes it.
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Inherits Assigned Unit"

    ''' <summary>
    ''' The DebutTrace call is matched by a FinTrace on every exit path, including early returns and
    ''' rethrows, so the trace log stays balanced.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' If the application check is not Ok, its state is returned before the working folder
            ' is emptied, so a rejected run deletes nothing.
            res = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If

            'We delete all the files in the jalralor working folder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            ' Runs only after the working folder has been emptied. The third argument is passed as
            ' Nothing.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'We save the user parameters
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch cwe As WindowsApplicationException
            ' A WindowsApplicationException already carries an error number, so it is rethrown
            ' unchanged with Throw, which keeps its stack trace. Only the trace is closed.
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException. The new exception gets the PreInit number, is logged
            ' with Trace.TraceError and is then thrown.
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_PreInit_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw cwe

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only when every step above succeeded; early returns
        ' skip the base call.
        Return MyBase.PreInit() 'Do not remove this line
    End Function

    ''' <summary>
    ''' Copies the source file and opens the copy, so the exercise edits the copy in the working
    ''' folder and not the source. The step order matters: SaveParamDocument reads userParameters,
    ''' which PreInit fills.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fis As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            Dim folders As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            With folders
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
                ' One source/destination pair is read from resources. "File_DestinationName_1" is
                ' also used to build the path opened below and the path PreTest checks, so all
                ' three refer to the same working file.
                fis = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                                Me.Resources.GetStringValue("File_SourceName_1"), _
                                Me.Resources.GetStringValue("File_DestinationName_1"))

                ' The copy is done by FileSystem.FileCopy, which is given the folders object
                ' holding this single file entry.
                .FileInfosList.Add(fis)

                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folders)
            End With

            ' Opens the file under the working folder, not the source folder.
            Me.document = ApplicationManager.Application.Documents.Open( _
                                Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activate makes the copy the active document, which PreTest checks and Test reads
            ' through ActiveDocument.
            Me.document.Activate()

            'We change the view to NormalView and make the nonprinting caracters visible
            My.Component.Init.ManageInitialView(Me.Paths)

            ' Passes userParameters, which PreInit saved, so Init depends on PreInit having run
            ' first.
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch cwe As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_Init_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw cwe

        Finally
            ' Clears the local reference on every path, including when an exception is thrown.
            fis = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init() 'Do not remove this line
    End Function

    ''' <summary>
    ''' Does no work of its own apart from tracing and error wrapping; it returns the base class
    ''' result.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch cwe As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_InitComplete_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw cwe

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete() 'Do not remove this line
    End Function

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok state at once, so later checks can
    ''' assume earlier ones passed. The document is obtained before its activity, bookmarks and
    ''' table are tested, and the table check comes last because Test indexes directly into that
    ''' table.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Common taks for all AU's
            res = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' Activates the application before the document checks run.
            ApplicationManager.Activate()

            'We get the document we work on
            res = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'We test if the workingFile is Active
            res = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            'We test if the view is the Normal View
            res = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' Both bookmarks, "e01" and "s01", must exist in the document for grading to proceed.
            res = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01"})
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

            ' Passes the stored document into the table check, whose own document parameter
            ' shadows the field.
            res = Me.isTableOK503(Me.Resources, Me.document)
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return res
            End If

        Catch cwe As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_PreTest_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw cwe

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest() 'do not remove this line

    End Function

    ''' <summary>
    ''' Replaces result with a new object and sets Score to 0 plus a message for the first failed
    ''' check, or to 100 when all pass. A failed check still returns an Ok ready state, because
    ''' grading itself completed; only exceptions signal a fault.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim strpoints As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Re-reads the document from the application's ActiveDocument rather than keeping the
            ' one opened in Init.
            Me.document = ApplicationManager.Application.ActiveDocument

            'We test the existence of a third line
            If Me.document.Tables.Item(1).Range.Rows.Count <> 3 Then
                'As we enter an error we don't go any further
                result.Score = 0
                ' "#1" in the response text is replaced by the row count found, so a four-row
                ' table puts "4" in the message.
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", Me.document.Tables.Item(1).Range.Rows.Count.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'We test the first cell
            strpoints = Me.document.Tables.Item(1).Columns(1).Cells(2).Range.Text
            ' A Word cell's Range.Text ends with a two-character end-of-cell marker, which is
            ' dropped here. A cell holding "abc" yields "abc", and an empty cell yields "". Text
            ' shorter than two characters would make Substring throw, and that is reported as a
            ' Test error.
            strpoints = strpoints.Substring(0, strpoints.Length - 2)

            ' Row 2 of the first column must be empty; lowercasing has no effect on this
            ' comparison.
            If strpoints.ToLower() <> String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'We test the second cell
            strpoints = Me.document.Tables.Item(1).Columns(2).Cells(2).Range.Text
            ' Trims the end-of-cell marker from the row 2 cell of the second column, the same way
            ' as above.
            strpoints = strpoints.Substring(0, strpoints.Length - 2)

            ' Row 2 of the second column must match the "Var_Cell2-2" resource, compared without
            ' regard to case.
            If strpoints.ToLower() <> Resources.GetStringValue("Var_Cell2-2").ToLower() Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'We test the third column
            strpoints = Me.document.Tables.Item(1).Columns(3).Cells(2).Range.Text
            ' Trims the end-of-cell marker from the row 2 cell of the third column.
            strpoints = strpoints.Substring(0, strpoints.Length - 2)

            ' Row 2 of the third column must read exactly "575"; lowercasing leaves digits
            ' unchanged.
            If strpoints.ToLower() <> Convert.ToString(575) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The insertion check runs last, only after all three cell values are right.
            If Not IsInsertionOK(Me.document) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are reached only when every earlier check has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch cwe As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_Test_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw cwe

        Finally
            ' Runs after early returns and exceptions too, so document is always Nothing once Test
            ' ends.
            Me.document = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' The common tasks decide whether cleanup continues. On the success path, steps run in a fixed
    ''' order: restore document settings, close the working file, close other files, restore user
    ''' settings, close files in the working folders, then run the final tasks. The checked steps
    ''' return their state on the first non-Ok result.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Common taks for all AU's
            res = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            ' A non-Ok state other than None is returned without any cleanup.
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'We close all the files except those in the Jalralor folders
                If res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When the state is None, files in the working folders are closed first. A
                    ' failed close returns its own state instead of the original one.
                    Dim closeResult As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

                    'We close all the working Files except those in the Jalralor folders
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
                    If Not closeResult.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                ' Reached for any non-Ok common result, after the None cleanup if that ran.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            'Restore the user parameters
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            ' We close the working Files
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'We close the other documents
            res = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The results of RestoreParamDocument and CloseWorkingFile are not checked. The
            ' sequence first stops here, when CloseOtherFiles is not Ok, and in that case the user
            ' settings are not restored.
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            'Restore the User Parameters (Auto-save, changer de casse auto, language control, suppression automatique d'espaces)
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'We close all the working Files except those in the Jalralor folders
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources), Me.Resources)
            ' The same folder closing step as in the None branch above, run here on the success
            ' path.
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            'Fermeture de l'application si nécessaire et lancement du navigateur
            res = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' The final tasks run only after all earlier cleanup steps returned Ok.
            If Not res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

        Catch cwe As WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_TestComplete_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw cwe

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step returned Ok.
        Return MyBase.TestComplete() 'do not remove this line

    End Function

#End Region

    ''' <summary>
    ''' Every structural failure returns ShowDialogAndStartAgain with the same warning message box
    ''' content, so the user sees one message and the phase is started again. Only unexpected
    ''' exceptions are wrapped and thrown.
    ''' </summary>
    Private Function isTableOK503(ByVal resourceManager As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim returnContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "isTableOK503")

        Try
            ' The message box content is filled before any check so each failure branch can return
            ' it unchanged.
            returnContent.Message = resourceManager.GetStringValue("General_Message_D")
            returnContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
            returnContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            returnContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning

            'We test if there is only one table
            If document.Tables.Count <> 1 Then
                ' Reached when the document has no table or more than one table.
                TraceHelp.FinTrace(Me.GetType.ToString, "isTableOK503", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, returnContent)
            End If

            'We test if the table is the according to the Quality Book
            If document.Tables.Item(1).Columns.Count <> 4 Or _
                    document.Tables.Item(1).Range.Cells.Count <> document.Tables.Item(1).Columns.Count * document.Tables.Item(1).Rows.Count Then
                ' Reached when the table does not have four columns, or when its cell count
                ' differs from columns times rows. For example, 3 rows by 4 columns must give 12
                ' cells; one pair of merged cells gives 11 and fails.
                TraceHelp.FinTrace(Me.GetType.ToString, "isTableOK503", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, returnContent)
            End If

            Try

                ' Each of the four columns is read only to provoke Word's error for columns that
                ' cannot be reached one by one, such as with mixed cell widths. That error becomes
                ' a dialog state rather than a thrown exception.
                For intTemp As Integer = 1 To 4
                    Dim colTemp As Microsoft.Office.Interop.Word.Column = document.Tables.Item(1).Columns.Item(intTemp)
                Next

            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "isTableOK503", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, returnContent)
            End Try

            ' The table passed every check, so Test can safely address columns 1 to 3 of it.
            TraceHelp.FinTrace(Me.GetType.ToString, "isTableOK503", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch cwe As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isTableOK503")
            Throw

        Catch ex As Exception
            ' Unexpected errors get the isTableOK503 number, are logged, and are rethrown to
            ' PreTest, which passes them on unchanged.
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk503 du point : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_isTableOK503_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk503")
            Throw cwe

        Finally
        End Try
    End Function

End Class
