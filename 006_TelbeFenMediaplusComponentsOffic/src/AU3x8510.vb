' Runs one Word-based assigned unit through its lifecycle phases, each overriding the base model
' and falling back to the base result once its own steps succeed. PreInit checks the host
' application, empties a folder, runs the common start tasks and stores the user parameters. Init
' copies the source file into the working folder, then opens and activates it in Word. PreTest
' chains checks on that document, and TestComplete restores settings and closes files. The
' userParameters field links the phases: it is filled in PreInit and read in Init and
' TestComplete, so PreInit must run first.
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms

Friend Class AU3x8510
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase stamps one of these numbers on the exceptions it wraps, so a logged error names
    ''' the method that failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        '74521738 à 74522737 sont reserves a l'objet aus (abstract unit step)
        AU3x8510_PreInit_Error = 74521738
        AU3x8510_Init_Error = 74521739
        AU3x8510_InitComplete_Error = 74521740
        AU3x8510_PreTest_Error = 74521741
        AU3x8510_Test_Error = 74521742
        AU3x8510_TestComplete_Error = 74521743
        AU3x8510_isTableOk510_Error = 74521744
        AU3x8510_ConvertedTableOk_Error = 74521745

    End Enum

#Region "Déclaration des variables"

    ''' <summary>
    ''' Holds the snapshot that PreInit takes. Init hands it to SaveParamDocument, and TestComplete
    ''' restores from it, so without PreInit both receive Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned by Init when the working copy is opened, then passed to the document, active-state
    ''' and bookmark checks in PreTest.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Reference list that ConvertedTableOk compares its twelve cell texts against.
    ''' </summary>
    Private initialRedtext As New List(Of String)
    Private documentManager As New Tools.DocumentManager


#End Region

#Region "Déclaration des Guids"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "Variables"

    ''' <summary>
    ''' Reads and writes pioPaths. The phases call its default member with resources and read
    ''' SourceFilePath, WorkingFolder and WorkingFile from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "PreInit"

    ''' <summary>
    ''' Every exit from the method closes the trace opened here: the early return, both catch blocks
    ''' and the normal end.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim functionReturnValue As ReadyState

            ' If the application check is not Ok, its ReadyState is returned unchanged before the
            ' folder is emptied, so a refused start deletes nothing.
            functionReturnValue = My.Component.PreInit.IsValidApplication(resources)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return functionReturnValue
            End If

            ' Clears the folder before any file is copied or opened, so the unit starts from an
            ' empty folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(resources, False))

            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Nothing)

            ' Taken after the common tasks have run; TestComplete later restores these values.
            userParameters = My.Component.PreInit.SaveUserParameters(resources)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_PreInit_Error}
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no step returned early or threw, so the final state comes from the
        ' base model.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init has no ReadyState checks of its own; any failure leaves it only as an exception.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Copies the resource file File_SourceName_1 from the source folder into the working
            ' folder under File_DestinationName_1. Word then works on this copy, not on the source
            ' file.
            Dim FolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder(resources)}
            Dim fileInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' The path is built from the same destination name used in the copy, so the copy must
            ' finish before Documents.Open runs.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))

            ' Makes the opened copy the active document before the view is set up and the document
            ' parameters are saved.
            document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            My.Component.Init.SaveParamDocument(userParameters)

            My.Component.Init.FinalTasks(resources, Paths)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_Init_Error}
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function


#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs its checks in a fixed order: common tasks, Word activation, document retrieval, active
    ''' document, view, bookmarks and tables. The first non-Ok ReadyState is returned at once, and
    ''' later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim functionReturnValue As ReadyState

            functionReturnValue = My.Component.PreTest.CommonTasks(resources, False)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

            ' Brings Word forward before the document is fetched and tested.
            My.Component.ApplicationManager.Activate()

            ' Looks up the document again from the working file path built from
            ' File_DestinationName_1, the same name Init opened.
            functionReturnValue = My.Component.PreTest.GetDocument(resources, document, Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Paths)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

            functionReturnValue = My.Component.PreTest.IsDocumentActive(resources, document)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

            functionReturnValue = My.Component.PreTest.ViewIncorrect(resources)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

            ' All four bookmark names are passed together for BookmarkExists to check against the
            ' document.
            functionReturnValue = My.Component.PreTest.BookmarkExists(resources, document, New String() {"e01", "s01", "s02", "s03"})
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

            ' Runs last, so the table check only sees a document that passed the bookmark check.
            functionReturnValue = isTableOk510(resources, document)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return functionReturnValue
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_PreTest_Error}
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Closes the unit's files and settings in a fixed order and returns at the first non-Ok
    ''' result.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim functionReturnValue As ReadyState

            functionReturnValue = My.Component.TestComplete.CommonTasks(resources, False)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                ' Only a None result from the common tasks triggers closing the files left in both
                ' folders. If that close fails, its result is returned instead of None. Any other
                ' non-Ok state is returned without closing anything.
                If functionReturnValue.ReadyState = ReadyState.enuReadyState.None Then
                    'Fermeture des documents restants
                    Dim closeReturnValue As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths(resources, False), resources)
                    If closeReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReturnValue
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return functionReturnValue
            End If

            ' On success, the document parameters are restored before working file 1 is closed.
            ' User parameters are restored only after the other files have been closed.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            functionReturnValue = My.Component.TestComplete.CloseOtherFiles(resources)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return functionReturnValue
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' A final pass over the working folder and the indexed folder after the user
            ' parameters are restored.
            functionReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(resources), Paths(resources, False), resources)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return functionReturnValue
            End If

            functionReturnValue = My.Component.TestComplete.FinalTasks(resources)
            If functionReturnValue.ReadyState <> ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return functionReturnValue
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_TestComplete_Error}
            Trace.TraceError(String.Concat("Error : ", newEx.ToString))

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns Ok when the document has at least one table. With zero tables it returns Ko carrying
    ''' a warning message box (General_Message_D, OK button, exclamation icon), and PreTest passes
    ''' that back as its result. For example, Tables.Count = 0 gives Ko, and Tables.Count = 1 gives
    ''' Ok.
    ''' </summary>
    Private Function isTableOk510(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal document As Microsoft.Office.Interop.Word.Document) As ReadyState

        ' This empty instance is replaced only on the Ko path; the Ok result carries no message.
        Dim messageContent As New MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isTableOk510")
        Try

            If document.Tables.Count < 1 Then
                messageContent = New MessageBoxContent With {.Message = resources.GetStringValue("General_Message_D"), .Title = resources.GetStringValue("MessageBox_Title_Warning"), .Buttons = MessageBoxButtons.OK, .Icon = MessageBoxIcon.Exclamation}
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk510", "ShowDialogAndStartAgain")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ko, messageContent)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk510", "Ok")
            Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk510")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction isTableOk510 du point : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_isTableOk510_Error}
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTableOk510")
            Throw newEx

        End Try

    End Function

    ''' <summary>
    ''' Collects the texts of cells 1 and 2 in rows 1 to 6 in row order (row 1 cell 1, row 1 cell 2,
    ''' row 2 cell 1, and so on), 12 strings in all. It then compares them with initialRedtext
    ''' through ListEquals with False as the third argument. A table with fewer than six rows or two
    ''' cells makes the Word call fail, and that error is wrapped with
    ''' AU3x8510_ConvertedTableOk_Error.
    ''' </summary>
    Private Function ConvertedTableOk(ByVal table As Microsoft.Office.Interop.Word.Table) As Boolean
        Dim listAddedParagraph As New List(Of String)
        Dim Common As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ConvertedTableOk")

        Try

            For rowNumber = 1 To 6
                For i = 1 To 2
                    ' Word ends each cell's text with a Chr(13) Chr(7) end-of-cell mark. TrimEnd
                    ' strips any trailing run of those two characters, so "Total" & Chr(13) &
                    ' Chr(7) becomes "Total" before the comparison.
                    listAddedParagraph.Add(table.Rows(rowNumber).Cells(i).Range.Text.TrimEnd(Convert.ToChar(13), Convert.ToChar(7)))
                Next
            Next

            ' A mismatch is logged as information and returns False. It does not throw, so the
            ' caller decides what a wrong table means.
            If Not Common.ListEquals(listAddedParagraph, Me.initialRedtext, False) Then
                Trace.TraceInformation("Retour : False")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ConvertedTableOk", "False")
                Return False
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ConvertedTableOk", "True")
                Return True

            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ConvertedTableOk")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ConvertedTableOk du point : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU3x8510_ConvertedTableOk_Error}
            Trace.TraceError("Error : " & newEx.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ConvertedTableOk")
            Throw newEx


        End Try


    End Function


#End Region


End Class
