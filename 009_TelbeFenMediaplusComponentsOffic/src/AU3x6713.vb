' Runs one Word exercise through the host's lifecycle phases, each overriding the base class and
' returning the base result when it succeeds. PreInit saves the user's Word settings into
' userParameters. Init copies two files into the working folder and opens the first one as the
' document. InitComplete turns that document into a form-letter mail merge that uses the second
' file as its data source, and PreTest checks it before the user works on it. TestComplete
' restores the saved settings and closes everything, so PreInit must run before Init and
' TestComplete, and Init before PreTest. TestMessageState grades a condition string by which
' operator it contains and which resource texts sit at fixed offsets.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Test.StateMessage.StateMessage
Imports Word = Microsoft.Office.Interop.Word


''' <summary>
''' The host calls the phase overrides in sequence. The userParameters and document fields carry
''' state from one phase to the next, so this instance must live across all phases.
''' </summary>
Friend Class AU3x6713
    Inherits AssignedUnitModel


    ' Variables globales
    ' Tableaux de paramètres
    Dim userParameters As Tools.UserParameters

    ' Objets
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

    ' Constantes et énumérations
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's catch-all handler stamps its own code on the wrapping exception, so a
        ''' logged error shows which phase failed. The values are consecutive, one per phase plus
        ''' one for TestMessageState.
        ''' </summary>
        AU3x6713_PreInit_Error = 22372368
        AU3x6713_Init_Error = 22372369
        AU3x6713_InitComplete_Error = 22372370
        AU3x6713_PreTest_Error = 22372371
        AU3x6713_Test_Error = 22372372
        AU3x6713_TestComplete_Error = 22372373
        AU3x6713_TestMessageState_Error = 22372374
    End Enum

    ''' <summary>
    ''' TestMessageState returns MessageE, MessageF or MessageG for the first check that fails, and
    ''' Bravo only when no check fails.
    ''' </summary>
    Private Enum enuMessageState
        MessageE
        MessageF
        MessageG
        Bravo
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' The getter casts the base class's untyped pioPaths to Component.Paths on every read. The
    ''' setter stores the value as given.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        ' The steps in this block are destructive, so they run only after the application check
        ' passes.
        Try

			
			' Test si l'unité assignée peut se dérouler sur l'application courante.
            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
			' Returning here skips emptying the folders and saving user parameters, so a refused
			' application leaves the disk untouched.
			If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                 Return state
            End If

			
            ' Supprime tous les fichiers contenus dans les dossiers source et travail.
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))
	
			' Fermer toutes les instances de Word restantes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' Sauvegarde des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As Exceptions.WindowsApplicationException

            ' Errors already wrapped by shared helpers are rethrown unchanged, which keeps their
            ' original error number instead of replacing it with this phase's code.
            Throw

        Catch ex As Exception

            ' Erreur dans la phase du preinit
            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            ' Any other failure is wrapped, tagged with the PreInit code and logged before it is
            ' rethrown.
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_PreInit_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
 
            Throw WrapperException
        End Try

        ' Traces
        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

        ' On success the base PreInit result is returned, not a locally built Ok state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' The order here matters. The files must be copied before Open can find them, and the document
    ''' must be open and active before the view and document parameters are applied to it.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")

        ' Objet permettant de lister les fichiers à copier.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        ' Declared outside the Try so that the Finally block can clear it whatever path is taken.
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            ' Copie des fichiers nécessaires dans le répertoire de travail.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' Files are copied from the source folder into the per-run working folder, so the user
            ' only ever edits copies.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' Ajout de la procedure dans le dossier
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The first pair is the file that is later opened as the document. Its destination
            ' name is reused in Open and in PreTest.GetDocument to build the working path.
            folderInfos.FileInfosList.Add(fileInfos)

            ' Ajout de la procedure de tri dans le dossier
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            ' The second pair is the file that InitComplete attaches as the mail merge data
            ' source, via the working folder and File_DestinationName_2.
            folderInfos.FileInfosList.Add(fileInfos)

            ' Copie
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Ouverture du document
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' InitComplete works through ActiveDocument rather than this field, so this document
            ' must be the active one.
            document.Activate()

            ' Fermeture de tous les fichiers word
            My.Component.Init.ManageInitialView(Paths)

            ' Initialisation des parametres utilisateurs word
            My.Component.Init.SaveParamDocument(userParameters)

            ' Execution des dernieres taches pour terminer l'initialisation
            My.Component.Init.FinalTasks(Me.Resources, Paths)
        Catch ex As Exceptions.WindowsApplicationException

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

            Throw
        Catch ex As Exception

            ' Erreur dans la phase du Init
            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_Init_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

            Throw WrapperException
        Finally
            ' The locals are cleared on every exit path, including both rethrows.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        ' Traces
        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Operates on the active document that Init opened. It sets up the merge, adjusts the view and
    ''' selection, and then saves the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim commonTools As New Tools.Common

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        Try

            ' Instruction pour mettre à jours les champs.
            My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()

            ' The main document type is set to form letters before the data source is attached.
            My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters


            ' Ouverture de la source de données du publipostage
            My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")))

            ' désactivation des bordures du tableau
            My.Component.ApplicationManager.Application.ActiveWindow.View.TableGridlines = False

            ' Scrolls the active window by one page. The selection is then moved to bookmark t01,
            ' which PreTest also requires to exist.
            commonTools.PageScroll(1)

            ' Mise en surbrillance de la case corrigée

            My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")

            ' Saving writes the merge setup and refreshed fields into the working file, which the
            ' later checks locate by path.
            My.Component.ApplicationManager.Application.ActiveDocument.Save()

        Catch ex As Exceptions.WindowsApplicationException

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            ' Erreur dans la phase d'initialisation
            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_InitComplete_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

            Throw WrapperException

        End Try

        ' Traces
        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs a chain of checks and stops at the first one that is not Ok. It traces the exit and
    ''' returns that state, so later checks never run on a failed earlier one. It reaches the base
    ''' PreTest only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        Try

            ' Action commune aux phases de prétest et de test
			Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' The common pre-test tasks come first. A non-Ok result here means none of the
            ' document checks run.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If
			
            ' Mettre le focus sur l'application courante.
            My.Component.ApplicationManager.Activate()

            ' Verif si le document est existant
            state = My.Component.PreTest.GetDocument(Me.Resources, document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the document field and the expected working path. This check,
            ' like those after it, depends on Init having opened the document.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' Verif si le document est active
            state = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' Verif que le type d'affichage est correct
            state = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' Verif si il y a les marques de signet dans le document
            state = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"s01", "t01"})
            ' Both bookmarks must be present. t01 is the one InitComplete moved the selection to.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If

            ' Verif si le document est un document de fusion
            state = My.Component.PreTest.isMergedDocument(Me.Resources, document)
            ' The last check confirms the document is still a merge document, as InitComplete
            ' configured it.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return state
            End If


        Catch ex As Exceptions.WindowsApplicationException

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

            Throw
        Catch ex As Exception

            ' Erreur dans la phase de pré - test
            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_PreTest_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

            Throw WrapperException
        End Try

        ' Traces
        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

        ' Reached only when all five checks return Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Restores the user's environment and closes files in a fixed order. Document parameters are
    ''' restored before the working file closes, user parameters after the other files close, and
    ''' the folders are cleared of open files before the final tasks. Any non-Ok state stops the
    ''' sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try
            ' The common completion tasks decide whether cleanup should run at all.
            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' When the state is not Ok, the restore steps below are skipped entirely.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On controle que le testComplete ne soit pas appelé par le gestionnaire d'erreur.
                If state.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Only for the None state, the working and source folders are still cleared of
                    ' open files. A failure in that step is returned in place of the original
                    ' state.
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        ' Traces
                        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                        Return closeState

                    End If

                End If

                ' Traces
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

                ' For any non-Ok state other than a failed folder close, the state from
                ' CommonTasks is returned unchanged.
                Return state

            End If


            ' Restitution des paramètres document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Fermeture du fichier.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Files other than the working file are closed next. If that fails, the user
            ' parameters are not restored.
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If


            ' restitution des parametres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' This is the same folder cleanup as the None path, run here after the user's settings
            ' are back in place.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

            ' Taches finales
            state = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' The final tasks are the last step that can cut the sequence short before the base
            ' TestComplete runs.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            ' Erreur dans la phase du testComplete
            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
            ' Wrapped with the TestComplete code and logged in the same way as the other phases.
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_TestComplete_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            Throw WrapperException
        End Try

        ' Traces
        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Operators are detected on the original text, where each must be followed by a space, for
    ''' example "= ". Offsets are measured on a copy with all spaces removed. The checks run in the
    ''' order =, &lt;, &gt;, &lt;&gt;, and the &lt; and &gt; checks are skipped whenever "&lt;&gt; "
    ''' is present. A check that passes falls through to the next one. A leading digit other than
    ''' the one or two each check accepts gives MessageG. A value left empty after the operator
    ''' makes Substring(0, 1) throw, and that error is wrapped with the TestMessageState code.
    ''' </summary>
    Private Function TestMessageState(ByVal codeFieldText As String) As enuMessageState
        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestMessageState")

        Try

            Dim _codeFildText As String
            Dim _idxstart As Integer
            Dim _logicSymbol As String


            ' Character 32 is the space. With every space removed, the offsets 2 and length + 4
            ' used below count only non-space characters.
            _codeFildText = codeFieldText.Replace(Convert.ToChar(32), "")

            ' detection symbole "=" -- condition E --
            If codeFieldText.Contains("= ") Then

                ' Adding 1 skips the operator, so _logicSymbol holds everything after the first
                ' "=" in the compacted text.
                _idxstart = (_codeFildText.IndexOf("=") + 1)
                _logicSymbol = _codeFildText.Substring(_idxstart, _codeFildText.Length - _idxstart)

                ' The first character after the operator picks which resource text is expected
                ' first. With "1", Var_Friday must start at index 2. If Var_Friday were 6
                ' characters long, Var_Saturday would then be expected at index 10 (6 + 4).
                Select Case _logicSymbol.Substring(0, 1)
                    Case "1"

                        ' A Var_Friday mismatch is reported as MessageE. When the substring runs
                        ' past the end, safeSubstring yields an empty string, so the result counts
                        ' as a mismatch instead of throwing.
                        If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then
                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageE
                        End If

                        ' The second text starts 4 characters after the end of the first text,
                        ' which itself began at index 2. That leaves two characters between the
                        ' two texts.
                        If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageF
                        End If

                    ' With "2" the order is reversed: Var_Saturday is expected at index 2 and
                    ' Var_Friday after it. A mismatch of each text still maps to the same message,
                    ' Saturday to MessageF and Friday to MessageE.
                    Case "2"

                        If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then
                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageF
                        End If

                        If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then


                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageE

                        End If


                    Case Else


                        ' traces
                        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If

            ' detection symbole "<" -- condition F --
            If Not codeFieldText.Contains("<> ") Then

                ' Reached only when "<> " is absent, so that the "<" inside "<>" is not taken for
                ' a less-than.
                If codeFieldText.Contains("< ") Then

                    _idxstart = (_codeFildText.IndexOf("<") + 1)
                    _logicSymbol = _codeFildText.Substring(_idxstart, _codeFildText.Length - _idxstart)


                    ' For less-than only the digit "2" is accepted, and it expects Var_Friday
                    ' first and Var_Saturday second.
                    Select Case _logicSymbol.Substring(0, 1)


                        Case "2"

                            If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then


                                ' traces
                                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                                Return enuMessageState.MessageE
                            End If

                            If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                                ' traces
                                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                                Return enuMessageState.MessageF
                            End If


                        Case Else


                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageG
                    End Select
                End If
            End If

            ' detection symbole ">"  -- condition G --
            If Not codeFieldText.Contains("<> ") Then

                If codeFieldText.Contains("> ") Then

                    _idxstart = (_codeFildText.IndexOf(">") + 1)
                    _logicSymbol = _codeFildText.Substring(_idxstart, _codeFildText.Length - _idxstart)

                    ' For greater-than only the digit "1" is accepted, and it expects Var_Saturday
                    ' first and Var_Friday second.
                    Select Case _logicSymbol.Substring(0, 1)

                        Case "1"

                            ' Unlike the "=" and "<" branches, a mismatch of the first text here
                            ' gives MessageE even though that text is Var_Saturday.
                            If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then

                                ' traces
                                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                                Return enuMessageState.MessageE
                            End If

                            If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then
                                ' traces
                                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                                Return enuMessageState.MessageF
                            End If


                        Case Else

                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageG
                    End Select

                End If

            End If

            ' detection symbole "<>"
            If codeFieldText.Contains("<> ") Then
                ' Searching for ">" rather than "<" makes the value start after both operator
                ' characters. For example, in "x<>2..." the value begins at "2".
                _idxstart = (_codeFildText.IndexOf(">") + 1)
                _logicSymbol = _codeFildText.Substring(_idxstart, _codeFildText.Length - _idxstart)
                Select Case _logicSymbol.Substring(0, 1)

                    Case "2"

                        If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then

                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageE
                        End If


                        If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageF
                        End If

                    ' In the not-equal branch, "2" expects Friday then Saturday and "1" expects
                    ' Saturday then Friday. In both cases a mismatch of the first text gives
                    ' MessageE and of the second gives MessageF.
                    Case "1"

                        If Not safeSubstring(_logicSymbol, 2, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then

                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageE
                        End If


                        If safeSubstring(_logicSymbol, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then
                            ' traces
                            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                            Return enuMessageState.MessageF
                        End If


                    Case Else


                        ' traces
                        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")
                        Return enuMessageState.MessageG
                End Select


            End If


            ' traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")

            ' Bravo is returned when no applicable check failed, including text that contains none
            ' of the four operators.
            Return enuMessageState.Bravo

        Catch ex As Exceptions.WindowsApplicationException

            ' traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")

            Throw
        Catch ex As Exception

            Dim WrapperException As New Exceptions.WindowsApplicationException("Une erreur est survenue dans la fonction TestMessageState de la classe : " & Me.[GetType]().ToString(), ex)
            WrapperException.ErrorNumber = enuExceptionNumber.AU3x6713_TestMessageState_Error
            Trace.TraceError("Error : " & WrapperException.ToString())

            ' traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestMessageState")

            Throw WrapperException
        End Try

    End Function

    ''' <summary>
    ''' Returns the requested slice, or an empty string when startIndex or length falls outside the
    ''' text. Short input then fails the equality tests in TestMessageState instead of raising an
    ''' error.
    ''' </summary>
    Private Function safeSubstring(myString As String, startIndex As Integer, length As Integer) As String

        ' Traces
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "safeSubstring")

        Try
            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "safeSubstring")

            ' The end trace is written before Substring runs, so the success path and the
            ' out-of-range path each log it once.
            Return myString.Substring(startIndex, length)
        Catch ex As ArgumentOutOfRangeException

            ' Traces
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "safeSubstring")

            ' Only ArgumentOutOfRangeException is caught here. Any other exception propagates to
            ' the caller's handlers.
            Return String.Empty
        End Try

    End Function

End Class
