' Grades a Word exercise on headers and footers by moving through the staged lifecycle inherited
' from AssignedUnitModel. PreInit validates the environment, empties a folder and saves the user's
' parameters. Init copies the exercise file into a working folder, opens it in Word and keeps it
' in the document field. PreTest runs blocking checks that send the user back with a dialog, Test
' scores the document 0 or 100 with a message, and TestComplete restores the saved parameters and
' closes files. The document and userParameters fields carry state between stages, so the stages
' must run in that order.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Class AU3x8804

    Inherits AssignedUnitModel
    '------------------------------------------------------------------------------------------------------------------------
    '                                                ATTRIBUTS PRIVES
    '------------------------------------------------------------------------------------------------------------------------
#Region "Attributs privés"
    ''' <summary>
    ''' Filled by PreInit. Init passes it to SaveParamDocument, and TestComplete passes it to
    ''' RestoreParamDocument and RestoreUserParameters, so PreInit must run before either of those
    ''' stages.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init to the opened working copy, then read by PreTest and its helper checks and by
    ''' Test. Test's Finally clears it on every exit path, so code that runs after Test cannot read
    ''' it unless it is assigned again.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Besoin commun"
    ''' <summary>
    ''' Word ends each paragraph's range text with character 13. The checks strip it so that a
    ''' header or footer holding only one empty paragraph, whose text is just this character,
    ''' compares equal to String.Empty.
    ''' </summary>
    Private CARRIAGE_RETURN As Char = Convert.ToChar(13) 'Saut de ligne
#End Region


    '------------------------------------------------------------------------------------------------------------------------
    '                                                ATTRIBUTS PROPRIETES
    '------------------------------------------------------------------------------------------------------------------------
#Region "Attributs propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. DirectCast throws
    ''' InvalidCastException when the stored object is of another type, and passes Nothing through
    ''' unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Preinit, Init et InitComplete"
    ''' <summary>
    ''' Every stage below follows the same error pattern. A WindowsApplicationException is rethrown
    ''' as is, so an error number already set deeper down survives. Any other exception is wrapped
    ''' with this class's own number from enuExceptionNumber. FinTrace is called on every exit path
    ''' so that it pairs with DebutTrace.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim _ReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' The application check runs first. If it is not Ok, its state goes straight back to
            ' the caller before any folder is purged or any parameter is saved.
            _ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An early return skips MyBase.PreInit, so the base stage runs only when every step
            ' here succeeded.
            If _ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _ReadyState
            End If

            ' Faire la purge du répertoire applicatif 
            FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Tâche décommune
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Enregistre les préférences utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The French message text is kept as it stands; only the error number identifies which
            ' stage failed.
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_PreInit_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Requires PreInit to have filled userParameters. The copy, open, activate and setup steps are
    ''' ordered so that the working file exists before Word opens it and is active before the view
    ''' and document settings are applied.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myFileInfos As FileInfos
        Try
            ' Both folders come from Paths. The destination is the working folder that PreTest and
            ' TestComplete later look up again with the same resource key.
            Dim myFolderInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The copy is renamed from the File_SourceName_1 resource to File_DestinationName_1.
            ' PreTest builds the path to check from that same destination name, so the two
            ' resource keys must stay consistent.
            myFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            FileSystem.FileCopy(myFolderInfos)

            'Ouvrir le fichier de l'exercice
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            ' These run only after the document is open and active, and SaveParamDocument receives
            ' the parameters saved by PreInit.
            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_Init_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            myFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Saves whichever document Word reports as active; Init activated the working copy, so that is
    ''' normally the one saved. The Count guard avoids reading ActiveDocument when Word has no
    ''' document open.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' With no open document this stage does nothing and still returns the base result.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_InitComplete_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest, Test et TestComplete"
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok, so the user
    ''' sees only one problem per attempt. The last three checks return ShowDialogAndStartAgain with
    ''' a warning message when the header or footer layout cannot be graded. MyBase.PreTest runs
    ''' only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim readystate As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Tâche décommune
            readystate = My.Component.PreTest.CommonTasks(Resources, False)
            ' Each later check reads the document field, so a failure here stops the checks before
            ' the document is touched.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'Activer l'application
            My.Component.ApplicationManager.Activate()

            'Contrôle du document
            readystate = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' The checks from here on all receive the document field that Init opened and that
            ' GetDocument has just checked.
            readystate = My.Component.PreTest.IsDocumentActive(Resources, document)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            readystate = My.Component.PreTest.ViewIncorrect(Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' The bookmark named e01 must be present in the document; its name is passed as a
            ' single-element array.
            readystate = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' The section count check receives 2. The header and footer checks below and Test all
            ' index Sections(1) and Sections(2).
            readystate = My.Component.PreTest.CountSectionOk(Resources, document, 2)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            ' Header checks run in this order: no extra objects, then the exact text, then the
            ' alignment. A document with a field in a header is therefore rejected before its text
            ' is compared.
            readystate = ContentHeaderOK(Resources, document)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            readystate = TextChangeHeaderOK(Resources, document)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            readystate = TextAlignOK(Resources, document)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_PreTest_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Produces a Result whose score is 0 or 100. The checks run in a fixed order and the first one
    ''' that fails sets the message key: Html_Response_C for footer content, A for a different first
    ''' page, SRF when odd and even pages are not enabled, and B when the section 2 even header is
    ''' linked to the previous section. Every outcome, failing or passing, returns an Ok ReadyState;
    ''' only exceptions escape.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim ListeFooter As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = Nothing
        Dim Footer_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Footer_sec2_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim showFieldCodes As Boolean
        Dim fieldCode As Microsoft.Office.Interop.Word.Range = Nothing
        Dim footerTextError As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned to the ByRef parameter before any check, so the caller
        ' receives a new object even when the method throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' RecupFooter returns two footers, or four when odd and even pages are enabled. The loop
        ' below therefore inspects the even-page footers only when that setting is on.
        ListeFooter = RecupFooter(document)
        ' These two footers are read directly, whatever the odd and even setting, because the
        ' checks below always test the section 1 primary footer and the section 2 even-page
        ' footer.
        Footer_sec1_principal = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
        Footer_sec2_pair = document.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)

        Try

            'S'il y a du contenu en trop dans les pieds de page
            For Each footer In ListeFooter
                ' A footer fails when it has more than one field or any content control or shape.
                ' One field is allowed, because the section 1 primary footer is expected to hold
                ' exactly one. VB's Or evaluates all three counts even when the first is already
                ' true.
                If footer.Range.Fields.Count > 1 _
                    Or footer.Range.ContentControls.Count > 0 _
                    Or footer.Shapes.Count > 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' The exact text comparison runs only when the footer holds exactly one field. With
            ' zero fields, footerTextError stays False, and the Fields.Count = 0 test in the
            ' condition below rejects the footer instead.
            If Footer_sec1_principal.Range.Fields.Count = 1 Then
                ' The user's current ShowFieldCodes setting is saved, then field codes are turned
                ' on so that the footer text read next contains the field's code instead of its
                ' result.
                showFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True
                Dim footerText As String = Footer_sec1_principal.Range.Text
                ' The first field's code range is read while codes are shown, and its text goes
                ' into the expected string built below.
                fieldCode = Footer_sec1_principal.Range.Fields(1).Code
                ' The saved setting is put back right after both reads, so the user's view is left
                ' as it was on the normal path.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = showFieldCodes
                ' Expected footer text, compared in lowercase: the Var_TextFooter resource, a
                ' space, character 19, the field code, character 21 and the paragraph mark 13. For
                ' example, if the resource were Page and the code were " PAGE ", the footer must
                ' read "page " + chr(19) + " page " + chr(21) + chr(13). Any other spacing or an
                ' extra paragraph makes it fail.
                If footerText.ToLower() <> Resources.GetStringValue("Var_TextFooter").ToLower() & Convert.ToChar(32) & Convert.ToChar(19) & fieldCode.Text.ToLower() & Convert.ToChar(21) & Convert.ToChar(13) Then
                    footerTextError = True
                End If
            End If

            ' Html_Response_C is chosen when the section 1 primary footer is empty once paragraph
            ' marks are removed, has other than one paragraph, has no field, or failed the text
            ' comparison. It is also chosen when the section 2 even-page footer has any text, any
            ' field, or other than one paragraph.
            If Footer_sec1_principal.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) = String.Empty _
                Or Footer_sec1_principal.Range.Paragraphs.Count <> 1 _
                Or Footer_sec1_principal.Range.Fields.Count = 0 _
                Or footerTextError _
                Or Footer_sec2_pair.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> String.Empty _
                Or (Footer_sec2_pair.Range.Paragraphs.Count <> 1 Or Footer_sec2_pair.Range.Fields.Count > 0) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Word stores these page-setup flags as integers, so the test is against 0 and not
            ' against False. Any nonzero value means a separate first-page header and footer is
            ' enabled, which this exercise rejects.
            If document.PageSetup.DifferentFirstPageHeaderFooter <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Odd and even pages must be enabled. This is tested after the footer checks, so a
            ' document failing both gets Html_Response_C rather than Html_Response_SRF.
            If document.PageSetup.OddAndEvenPagesHeaderFooter = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The section 2 even-page header must not be linked to section 1. Because
            ' TextChangeHeaderOK already requires this header to be empty, this check separates an
            ' empty unlinked header from a linked one.
            If document.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every earlier check passed; 100 is the only non-zero score this
            ' method gives.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_Test_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        Finally
            ' Runs on every exit, including the early Return statements inside the Try, so the
            ' field is always cleared once Test ends.
            document = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Shuts down the exercise in order: restore document parameters, close working file 1, close
    ''' other files, restore the user environment, close files in the application folders, then run
    ''' the final tasks. Each step that returns a state stops the sequence when that state is not
    ''' Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim readystate As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'Tâche décommune
            readystate = My.Component.TestComplete.CommonTasks(Resources, False)
            ' When CommonTasks does not return Ok, the remaining cleanup steps are skipped.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state means the user asked for the files in the working and application
                ' folders to be closed. That close is tried first, and its own state is returned
                ' only when it fails.
                If readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'L'utilisateur demande au contrôlant de fermer tous les fichiers qui sont dans les répertoires de l'application
                    Dim readystateTemp As AssignedUnit.ReadyState
                    ' The folders passed are the working folder and the folder that PreInit
                    ' emptied, so both directories are cleared of open files.
                    readystateTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If readystateTemp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readystateTemp
                    End If
                End If
                ' After a successful close, or for any non-Ok state other than None, the original
                ' CommonTasks state is returned unchanged.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Restaurer les préférences utilisateur
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermer les fichiers
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les autre fichiers sauf le playlist
            readystate = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other files fails, the user parameters are not restored, because the
            ' method returns before RestoreUserParameters.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Restaurer l'environnement utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'L'utilisateur demande au contrôlant de fermer tous les fichiers qui sont dans les répertoires de l'application
            readystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' This is the same folder close as the one in the None branch above, here run on the
            ' normal path after the environment has been restored.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

            'Tâches finales
            readystate = My.Component.TestComplete.FinalTasks(Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_TestComplete_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    '------------------------------------------------------------------------------------------------------------------------
    '                                                ACTIONS PRIVEES
    '------------------------------------------------------------------------------------------------------------------------
#Region "Actions privées"

    '------------------------------------------------------------------------------------------------------------------------
    '                                                PROCEDURES - FONCTIONS PRIVEES
    '------------------------------------------------------------------------------------------------------------------------
#Region "Procédures - fonctions privées"

    ''' <summary>
    ''' Returns the primary headers of sections 1 and 2, in that order, and adds the even-page
    ''' headers of sections 1 and 2 only when odd and even pages are enabled. The result therefore
    ''' always has 2 or 4 items, and the document must have at least two sections.
    ''' </summary>
    Private Function RecupHeader(document As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Dim Header_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Header_sec1_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Header_sec2_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Header_sec2_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        Dim ListeHeader As New List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupHeader")

        Try

            Header_sec1_principal = document.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            Header_sec2_principal = document.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            ListeHeader.Add(Header_sec1_principal)
            ListeHeader.Add(Header_sec2_principal)

            ' Any nonzero value counts as enabled, matching how Test reads the same page-setup
            ' flag.
            If document.PageSetup.OddAndEvenPagesHeaderFooter <> 0 Then

                Header_sec1_pair = document.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                Header_sec2_pair = document.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)

                ListeHeader.Add(Header_sec1_pair)
                ListeHeader.Add(Header_sec2_pair)

            End If


            TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")

            Return ListeHeader

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupHeader du point : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_RecupHeader_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupHeader")
            Throw myEx
        End Try
    End Function

    ''' <summary>
    ''' Same shape as RecupHeader but for footers: sec1 primary, sec2 primary, then sec1 even and
    ''' sec2 even when odd and even pages are enabled. Test relies on this list for its
    ''' extra-content loop.
    ''' </summary>
    Private Function RecupFooter(document As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Dim Footer_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Footer_sec1_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Footer_sec2_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Footer_sec2_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        Dim ListeFooter As New List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupFooter")

        Try

            Footer_sec1_principal = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            Footer_sec2_principal = document.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            ListeFooter.Add(Footer_sec1_principal)
            ListeFooter.Add(Footer_sec2_principal)

            If document.PageSetup.OddAndEvenPagesHeaderFooter <> 0 Then

                Footer_sec1_pair = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                Footer_sec2_pair = document.Sections(2).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                ListeFooter.Add(Footer_sec1_pair)
                ListeFooter.Add(Footer_sec2_pair)

            End If


            TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")

            Return ListeFooter

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupFooter du point : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_RecupFooter_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RecupFooter")
            Throw myEx
        End Try
    End Function

    ''' <summary>
    ''' Rejects any header in RecupHeader's list that holds even one field, content control or
    ''' shape, with a threshold of 1, where Test's footer threshold for fields is 2. The even-page
    ''' headers are checked only when odd and even pages are enabled.
    ''' </summary>
    Private Function ContentHeaderOK(resources As V1.ResourceManager, document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

        Dim msgContent As New MessageBoxContent
        Dim Liste_Header As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentHeaderOK")

        Try
            Liste_Header = RecupHeader(document)

            'S'il y a du contenu dans le Header
            For Each header In Liste_Header
                ' The loop returns on the first header that fails; later headers are not
                ' inspected.
                If header.Range.Fields.Count >= 1 _
                    Or header.Range.ContentControls.Count >= 1 _
                    Or header.Shapes.Count >= 1 Then
                    msgContent.Message = resources.GetStringValue("General_Message_D")
                    msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    msgContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    msgContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                    'il ne faut en mettre qu'un seul à Exclamation dans le message
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "ShowDialogAndStartAgain")
                    ' The state carries the message box content, so the caller can show the
                    ' warning and start the check again.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
                End If
            Next

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_ContentHeaderOK_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK")
            Throw myEx
        End Try

    End Function

    ''' <summary>
    ''' Requires the section 1 primary header to be a single paragraph whose text, without paragraph
    ''' marks, equals the Var_TextHeader resource exactly, case included; the footer comparison in
    ''' Test ignores case. The section 2 even-page header must be a single empty paragraph.
    ''' </summary>
    Private Function TextChangeHeaderOK(resources As V1.ResourceManager, document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

        Dim msgContent As New MessageBoxContent
        Dim Header_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim Header_sec2_pair As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TextChangeHeaderOK")

        Try

            Header_sec1_principal = document.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            Header_sec2_pair = document.Sections(2).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)

            ' Replace removes every character 13, not just the last one. A two-paragraph header
            ' such as "Ti" + chr(13) + "tle" + chr(13) would read as "Title", so the
            ' Paragraphs.Count test is what rejects it. Me.Resources reads the class member rather
            ' than the resources parameter; PreTest passes that same member, so both match.
            If Header_sec1_principal.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) = String.Empty _
                Or Header_sec1_principal.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> Me.Resources.GetStringValue("Var_TextHeader") _
                Or Header_sec1_principal.Range.Paragraphs.Count <> 1 _
                Or Header_sec2_pair.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> String.Empty _
                Or Header_sec2_pair.Range.Paragraphs.Count <> 1 Then
                'S'il n'y a pas le bon texte dans le Header.
                msgContent.Message = resources.GetStringValue("General_Message_D")
                msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                msgContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                msgContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                'il ne faut en mettre qu'un seul à Exclamation dans le message
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextChangeHeaderOK du point : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_TextChangeHeaderOK_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK")
            Throw myEx
        End Try

    End Function


    ''' <summary>
    ''' Checks only the first paragraph of each part: the section 1 primary header must be
    ''' right-aligned and the section 1 primary footer left-aligned. Any other alignment, including
    ''' justified or centered, fails.
    ''' </summary>
    Private Function TextAlignOK(resources As V1.ResourceManager, document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState

        Dim msgContent As New MessageBoxContent
        Dim Footer_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TextAlignOK")

        Try

            Dim Header_sec1_principal As Microsoft.Office.Interop.Word.HeaderFooter = document.Sections(1).Headers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            Footer_sec1_principal = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            ' TextChangeHeaderOK runs before this and already required the header to be one
            ' paragraph, so Paragraphs(1) covers the whole header here. No such check has run on
            ' the footer before this point.
            If Header_sec1_principal.Range.Paragraphs(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight _
                Or Footer_sec1_principal.Range.Paragraphs(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft Then
                'Si l'alignement du Header ou du Footer n'est pas le bon.
                msgContent.Message = resources.GetStringValue("General_Message_D")
                msgContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                msgContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                msgContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                'il ne faut en mettre qu'un seul à Exclamation dans le message
                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK")
            Throw
        Catch ex As Exception
            Dim myEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextAlignOK du point : " + Me.GetType.ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU3x8804_TextAlignOK_Error
            Trace.TraceError("Error : " + myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK")
            Throw myEx
        End Try

    End Function
#End Region
#End Region

#Region "Enum"
    ''' <summary>
    ''' Each value is assigned to ErrorNumber in the catch block of the method whose name it
    ''' carries, and only when a non-WindowsApplicationException is wrapped there.
    ''' </summary>
    Private Enum enuExceptionNumber
        'information
        AU3x8804_PreInit_Error = 74522028
        AU3x8804_Init_Error = 74522029
        AU3x8804_InitComplete_Error = 74522030
        AU3x8804_PreTest_Error = 74522031
        AU3x8804_Test_Error = 74522032
        AU3x8804_TestComplete_Error = 74522033
        AU3x8804_RecupFooter_Error = 74522036
        AU3x8804_RecupHeader_Error = 74522037
        AU3x8804_ContentHeaderOK_Error = 74522038
        AU3x8804_TextChangeHeaderOK_Error = 74522039
        AU3x8804_TextAlignOK_Error = 74522040
    End Enum

    Private Enum TypeObjet
        Aucun = 0
        ContentControl = 1
        Field = 2
        Shape = 3
    End Enum
#End Region

End Class
