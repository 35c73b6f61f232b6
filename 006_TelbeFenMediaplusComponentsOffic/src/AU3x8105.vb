' Grades a Word exercise through the assigned-unit lifecycle. PreInit checks the application,
' empties the temporary folder and saves the user's settings. Init copies the exercise file into
' the working folder and opens it in Word, and InitComplete records its paragraph count. PreTest
' runs a chain of readiness checks that stops at the first state that is not Ok, and Test scores
' the last paragraph of the active document against the expected text from the resources.
' TestComplete restores the saved settings and closes the files; the phases share the
' userParameters, document and documentManager fields, so they rely on being called in this order.
Imports System.IO.File
Imports System.Xml.XPath
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Class AU3x8105
    Inherits AssignedUnitModel

#Region "Variables globales"
    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters; Init saves the document settings from it and
    ''' TestComplete restores both from it, so PreInit must have run before either of them.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy, replaced in Test by Word's active document and reset
    ''' to Nothing in Test's Finally block, so it holds no document once Test has run.
    ''' </summary>
    Dim document As Document = Nothing
    ''' <summary>
    ''' Carries the paragraph count taken in InitComplete over to the IsNumberparagraphOK check in
    ''' PreTest.
    ''' </summary>
    Dim documentManager As New Tools.DocumentManager
#End Region

#Region "Enum"
    ''' <summary>
    ''' One error number per lifecycle phase, set as ErrorNumber on the wrapping exception so that a
    ''' logged failure shows which phase it came from.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8105_PreInit_Error = 74521254
        AU3x8105_Init_Error = 74521255
        AU3x8105_InitComplete_Error = 74521256
        AU3x8105_PreTest_Error = 74521257
        AU3x8105_Test_Error = 74521258
        AU3x8105_TestComplete_Error = 74521259
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Accesseurs"
    ''' <summary>
    ''' Backed by pioPaths; it supplies the source, working and temporary folders used by Init,
    ''' PreTest and TestComplete.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
        Get
            Return pioPaths
        End Get
    End Property
#End Region

#Region "Public Methods"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            'Vérification de la version de l'application
            Dim oResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' If the application check is not Ok, its state is returned as it is, and neither the
            ' folder cleanup, the common tasks nor the base PreInit runs.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode Preinit   -----------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oResult
            End If

            'Vider le dossier des fichiers temporaires
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            'Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarder les paramètres de l'utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ExceptionWindows As WindowsApplicationException
            'Sortie dans la méthode Preinit   ---------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Already a plugin exception, so it is rethrown unchanged and keeps its own error
            ' number; every phase below handles this case the same way.
            Throw
        Catch Exception As Exception
            ' Any other exception is wrapped, given the PreInit error number and logged before
            ' being thrown; FinTrace is called on each exit path so every DebutTrace has a
            ' matching end trace.
            Dim ExceptionWindows As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & ExceptionWindows.ToString())
            'Sortie dans la méthode Preinit   -------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ExceptionWindows
        End Try
        'Sortie dans la méthode Preinit   -----------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base PreInit gives the final state only after all the local steps above succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside the Try so the Finally block can release it whether the copy succeeds
        ' or fails.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            '1.Copie des fichiers sources dans le dossier de travail
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' The file is copied under File_DestinationName_1, and that same resource name is used
            ' below to open it and in PreTest to find it again, so these uses must stay in step.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                 Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            '2.Ouvrir le fichier dans Word
            Me.document = My.Component.ApplicationManager.Application.Documents.Open( _
                Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Word opens the working copy rather than the source file, and activating it makes it
            ' the active document that Test later reads through ActiveDocument.
            Me.document.Activate()

            'Manager InitialView
            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarde des paramètres spécifiques au document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Tâches communes de fin de l'initialisation
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch ExceptionWindows As WindowsApplicationException
            'Sortie dans la méthode Init   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch Exception As Exception
            Dim ExceptionWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & ExceptionWindows.ToString())
            'Sortie dans la méthode Init   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ExceptionWindows
        Finally
            oFileInfos = Nothing
        End Try
        'Sortie dans la méthode Init   ----------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached only when the copy, the opening and the common initialisation tasks all
        ' completed without an exception.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' Counts the paragraphs of the working copy as it was opened, before the user edits
            ' it; if Init did not set document, this throws a NullReferenceException, which is
            ' wrapped with the InitComplete error number.
            documentManager.ParagraphsCount = document.Paragraphs.Count


        Catch ExceptionWindows As WindowsApplicationException
            'Sortie dans la méthode InitComplete   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch Exception As Exception
            Dim ExceptionWindows As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ExceptionWindows.ToString())
            'Sortie dans la méthode InitComplete   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ExceptionWindows
        End Try
        'Sortie dans la méthode InitComplete   --------------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'Tâches communes
            Dim oResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' Each check below returns its state at the first result that is not Ok, so later
            ' checks and the base PreTest run only when every earlier one passed; the document has
            ' to be found before it is checked for being active, for bookmarks or for paragraphs.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   -----------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            'Activer l'application
            My.Component.ApplicationManager.Activate()

            '3.Récupérer le Document
            oResult = My.Component.PreTest.GetDocument(Me.Resources, document, _
                   Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   ------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            '4.Vérifier si le Document est Actif
            oResult = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   ------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            '5.Manager Initial View
            oResult = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   ------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            '6.Vérifier la présence d'un signet
            Dim myBookmarks() As String = New String() {"e01"}
            ' The working document must still contain the bookmark e01 before grading can go
            ' ahead.
            oResult = My.Component.PreTest.BookmarkExists(Me.Resources, document, myBookmarks)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   ------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If

            ' Compares the document with the paragraph count that InitComplete stored in
            ' documentManager.
            oResult = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, document, documentManager)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode PreTest   ------------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return oResult
            End If
        Catch ExceptionWindows As WindowsApplicationException
            'Sortie dans la méthode PreTest   -----------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch Exception As Exception
            Dim ExceptionWindows As _
            New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error " & ExceptionWindows.ToString())
            'Sortie dans la méthode PreTest   -----------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ExceptionWindows
        End Try
        'Sortie dans la méthode PreTest   -------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Returned only when every check in the chain reported Ok.
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim textAComp As String = String.Empty
        Dim _Common As New Tools.Common
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Test")
        ' The caller's result is replaced before the Try, so it receives a fresh Result even when
        ' grading throws.
        result = New Interfaces.AssignedUnit.Result
        Try
            ' Reads whichever document Word has active at grading time, which may not be the one
            ' opened in Init.
            document = My.Component.ApplicationManager.Application.ActiveDocument
            ' Only the last paragraph is graded; Word ends a paragraph's range text with its
            ' paragraph mark, a carriage return.
            textAComp = document.Paragraphs.Last.Range.Text
            'enlever le retour à la ligne
            If textAComp.EndsWith(Convert.ToChar(Keys.Enter)) = True Then
                ' Drops that final carriage return by reading the text from Word again; for
                ' example, a range text of abc followed by the mark, length 4, becomes abc, length
                ' 3.
                textAComp = _Common.safeSubstring(document.Paragraphs.Last.Range.Text, 0, textAComp.Length - 1)
            End If
            'On enlève les espaces à la fin de la chaine
            If textAComp.Trim(Convert.ToChar(Keys.Space)) = textAComp Then
                ' Reached only when trimming spaces from both ends left the text unchanged, so a
                ' leading or trailing space has already been ruled out; a tab anywhere in the text
                ' then gives response C.
                If textAComp.Contains(Convert.ToChar(Keys.Tab)) = False Then
                    If textAComp.Contains(Me.Resources.GetStringValue("Var_Text")) Then
                        ' The text already contains Var_Text, so equal length means the two are
                        ' identical: with Var_Text abc, the text abc scores 100, while abc d
                        ' contains it but has length 5 against 3 and gets response D.
                        If textAComp.Length = Me.Resources.GetStringValue("Var_Text").Length Then
                            result.Score = 100
                            result.Message = Me.Resources.HtmlWellDone
                        Else
                            result.Score = 0
                            result.Message = Me.Resources.GetStringValue("Html_Response_D")
                            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_D")
                            ' Early returns still pass through the Finally block, which clears
                            ' document and _Common.
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    Else
                        ' The expected text does not appear anywhere in the last paragraph.
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_SRF")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Else
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                'l'utilisateur a tapé 2 espaces. 2 cas: 1- Le 1er espace est une indentation, 2- solution trop longue
                result.Score = 0
                ' Trim removes spaces at either end, so both a leading and a trailing space send
                ' the answer here.
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch ExceptionWindows As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw
        Catch Exception As Exception
            Dim ExceptionWindows As _
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & ExceptionWindows.ToString())
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw ExceptionWindows
        Finally
            'Sortie dans la méthode Test   ------------------------------------------
            _Common = Nothing
            ' Clearing the field after every outcome means no later phase can use document unless
            ' it is set again.
            document = Nothing
        End Try
        'Sortie dans la méthode Test   ----------------------------------------
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Ok")
        ' Reached only on an exact match; the score travels back through result, while the
        ' returned state is Ok for every graded outcome.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Entrée dans la méthode   -------------------------------------------
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim oResult As AssignedUnit.ReadyState

            'Tâches communes
            oResult = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A common result that is not Ok ends the phase; only the None state first tries to
            ' close the files left in the working and temporary folders.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Fermer tous les fichiers / TaskManager
                    Dim result As AssignedUnit.ReadyState = _
                            My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), _
                                Me.Paths(Me.Resources, False), Me.Resources)
                    ' A failed cleanup is reported in place of the None state, and otherwise None
                    ' itself is returned, so the restore and close steps below are skipped in both
                    ' cases.
                    If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Sortie dans la méthode TestComplete   --------------------------------
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return result
                    End If
                End If

                'Sortie dans la méthode TestComplete   --------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oResult
            End If

            'Restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Document settings are restored and the working file closed before the other files
            ' are closed and the user settings restored, which undoes Init and PreInit in reverse
            ' order.
            oResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode TestComplete   --------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oResult
            End If

            'Restaurer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermer tous les fichiers / TaskManager
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), _
                            Me.Paths(Me.Resources, False), Me.Resources)
            ' Runs the same folder cleanup as the None branch above, this time as part of the
            ' normal shutdown.
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode TestComplete   --------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oResult
            End If

            'Tâches finales
            oResult = My.Component.TestComplete.FinalTasks(Me.Resources)
            If oResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Sortie dans la méthode TestComplete   --------------------------------
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return oResult
            End If

        Catch ExceptionWindows As WindowsApplicationException
            'Sortie dans la méthode TestComplete   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch Exception As Exception
            Dim ExceptionWindows As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), Exception)
            ExceptionWindows.ErrorNumber = enuExceptionNumber.AU3x8105_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ExceptionWindows.ToString())
            'Sortie dans la méthode TestComplete   --------------------------------
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ExceptionWindows
        End Try
        'Sortie dans la méthode TestComplete   --------------------------------
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' The base TestComplete runs only after every cleanup step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
