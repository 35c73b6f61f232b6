' Runs one Word exercise through its lifecycle phases. PreInit checks the Office application,
' empties a folder obtained from Paths and saves the user's parameters. Init copies the exercise
' file into the working folder and opens it, InitComplete records the window's formatting-mark
' flags and then turns them off, PreTest runs a chain of readiness checks, Test scores whether the
' marks are shown again, and TestComplete restores the saved settings and closes files. The phases
' share state through fields: userParameters is filled in PreInit and used in Init and
' TestComplete, the seven show flags are captured in InitComplete and written back by
' RestoreOptionsWord104, and document is set in Init and replaced in Test. Every phase handles
' errors the same way: a WindowsApplicationException is rethrown unchanged, and any other
' exception is wrapped with a phase-specific ErrorNumber, logged with Trace.TraceError and thrown,
' with the trace opened at the start closed on each exit path.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.Factory
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component

''' <summary>
''' Each phase override returns a ReadyState; when a check inside a phase yields a non-Ok state,
''' that state is returned at once and the base implementation of the phase is not called.
''' </summary>
Friend Class AU3x8104
    Inherits AssignedUnitModel

    Public Sub New()
        MyBase.New()
    End Sub

#Region " ENUMS "
    ''' <summary>
    ''' Error numbers stamped on the wrapper exceptions, one per phase plus one for
    ''' RestoreOptionsWord104, so a logged error tells which step it came from.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8104_PreInit_Error = 74521246
        AU3x8104_Init_Error = 74521247
        AU3x8104_InitComplete_Error = 74521248
        AU3x8104_PreTest_Error = 74521249
        AU3x8104_Test_Error = 74521250
        AU3x8104_TestComplete_Error = 74521251
        AU3x8104_RestoreOptionsWord104_Error = 74521253
    End Enum
#End Region

#Region " MEMBER VARIABLES "
    ' Parametres utilisateur
    Private userParameters As Tools.UserParameters
    ' Document Office
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ' Etat des marques simples dans la fenêtre office
    Private showTabs As Boolean
    ''' <summary>
    ''' Together with showTabs, these hold the view flags read in InitComplete before they are
    ''' cleared, and RestoreOptionsWord104 writes them back; any flag not yet captured keeps its
    ''' default of False.
    ''' </summary>
    Private showSpaces As Boolean
    Private showParagraphs As Boolean
    Private showHyphens As Boolean
    Private showHiddenText As Boolean
    Private showObjectAnchors As Boolean
    Private showAllMarks As Boolean
#End Region

#Region " PROPERTIES "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths; the class uses the result both as an object (SourceFilePath,
    ''' WorkingFolder, WorkingFile) and with arguments, as Paths(Me.Resources, False), the folder
    ''' emptied in PreInit and searched again in TestComplete.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " METHODS "

    ''' <summary>
    ''' Stops at a failing application check and returns its state unchanged, so the folder is not
    ''' emptied and userParameters stays unset; only after a passing check and full setup does
    ''' MyBase.PreInit decide the returned state.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' Vérifier que l'application office est valide
            state = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Si la vérif d'application est KO
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            Else
                '------------------------------------------------------------------------
                ' Vider en cache le dossier Source
                '------------------------------------------------------------------------
                EmptyTheFolder(Paths(Me.Resources, False))

                ' Runs after the folder has been emptied, and the user parameters are saved
                ' afterwards into userParameters, which Init and TestComplete later pass on.
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

                'Enregistrement des données utilisateur
                userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

            End If
        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the plugin's own type are rethrown with Throw so their
            ' ErrorNumber and stack stay intact.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped so callers always receive a
            ' WindowsApplicationException carrying this phase's error number and the original as
            ' inner exception.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check passed and every setup step returned without
        ' throwing.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Word and records the
    ''' document configuration; it passes userParameters on, so PreInit must have run first.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can release it whatever the outcome.
        Dim fi As FileInfos
        Try
            '------------------------------------------------------------------------
            ' Création du dossier source
            '------------------------------------------------------------------------
            Dim currentFolder As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
            ' The destination name read here is read again to open the copy below and to locate
            ' the working file in PreTest, so all three places use the same resource key.
            fi = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            currentFolder.FileInfosList.Add(fi)
            ' The copy must happen before Documents.Open, which opens the file in the working
            ' folder rather than the source.
            FileCopy(currentFolder)

            '------------------------------------------------------------------------
            ' Ouverture de la page fondamentaux mise en page
            '------------------------------------------------------------------------
            document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the opened copy makes its window the ActiveWindow that InitComplete reads
            ' and changes.
            document.Activate()

            '------------------------------------------------------------------------
            ' Afficher le formulaire de contôle
            '------------------------------------------------------------------------
            My.Component.Init.ManageInitialView(Paths)

            ' Enregistrer la config du doc
            My.Component.Init.SaveParamDocument(userParameters)

            '------------------------------------------------------------------------
            ' On effectue les taches de finalisation
            '------------------------------------------------------------------------
            My.Component.Init.FinalTasks(Me.Resources, Paths)
        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exc
        Finally
            fi = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Takes a snapshot of the seven view flags, then clears them so the exercise starts with no
    ''' formatting marks shown; every read happens before any write, otherwise the snapshot would
    ''' record the cleared values instead of the user's own.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        '-------------------------------------------------------------------
        ' Trace
        '-------------------------------------------------------------------
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Sauvegarde des options d'affichage
            showTabs = ApplicationManager.Application.ActiveWindow.View.ShowTabs
            showSpaces = ApplicationManager.Application.ActiveWindow.View.ShowSpaces
            showParagraphs = ApplicationManager.Application.ActiveWindow.View.ShowParagraphs
            showHyphens = ApplicationManager.Application.ActiveWindow.View.ShowHyphens
            showHiddenText = ApplicationManager.Application.ActiveWindow.View.ShowHiddenText
            showObjectAnchors = ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors
            showAllMarks = ApplicationManager.Application.ActiveWindow.View.ShowAll

            ' Affichage des marques simples
            ApplicationManager.Application.ActiveWindow.View.ShowAll = False
            ' ShowAll is cleared first, then each individual mark; with ShowAll False and all six
            ' individual flags False, the display starts in the case Test scores as 0.
            ApplicationManager.Application.ActiveWindow.View.ShowTabs = False
            ApplicationManager.Application.ActiveWindow.View.ShowSpaces = False
            ApplicationManager.Application.ActiveWindow.View.ShowParagraphs = False
            ApplicationManager.Application.ActiveWindow.View.ShowHyphens = False
            ApplicationManager.Application.ActiveWindow.View.ShowHiddenText = False
            ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors = False

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exc
        End Try
        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs five readiness checks in a fixed order, activating the application before the second,
    ''' and returns the first non-Ok state so later checks are skipped; MyBase.PreTest decides the
    ''' state only when all five pass.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            '------------------------------------------------------
            ' Verif. de la config du doc
            '------------------------------------------------------

            ' 1. On verifie que les bonnes marques sont affichées
            state = My.Component.PreTest.CommonTasks(Resources, False)
            ' Si on a pas les bonnes marques on quitte
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            Else

                '------------------------------------------------------
                ' Le document NE contient PAS une appli. OK.
                '------------------------------------------------------

                ' 2. Activer l'application
                ApplicationManager.Activate()
                ' 3.control doc
                state = My.Component.PreTest.GetDocument(Me.Resources, document, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                ' GetDocument receives the document field set in Init and the working file path
                ' built from the same resource key used to open it.
                If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return state
                Else

                    ' 4. Vérif si document est activé
                    state = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
                    If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                        Return state
                    Else

                        ' 5. vérif qu'on est en affichage page inactif
                        state = My.Component.PreTest.ViewIncorrect(Me.Resources)
                        If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                            Return state
                        Else

                            ' 6. on verifie que les fondamentaux ont été retirés
                            state = My.Component.PreTest.BookmarkExists(Me.Resources, document, {"e01"})
                            ' The bookmark list holds the single name e01; a non-Ok state from
                            ' this last check ends PreTest like the earlier ones.
                            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                                Return state
                            End If

                        End If
                    End If
                End If
            End If
        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Full marks when ShowAll is on or all six individual marks are on, otherwise zero with the
    ''' SRF response message; both outcomes return an Ok ReadyState and MyBase.Test is not called.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is created on each call, so no score or message survives from an earlier
        ' run.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' The document field is replaced by whichever document is active at test time, and the
        ' Finally block sets it to Nothing on every exit, including the early zero-score return
        ' and any exception.
        Try

            '----------------------------------------------------------------------
            ' Controle de la mise en page
            '----------------------------------------------------------------------
            document = ApplicationManager.Application.ActiveDocument

            ' Comparaison des marques
            If Not document.ActiveWindow.View.ShowAll And _
            ( _
                Not document.ActiveWindow.View.ShowTabs Or _
                Not document.ActiveWindow.View.ShowSpaces Or _
                Not document.ActiveWindow.View.ShowParagraphs Or _
                Not document.ActiveWindow.View.ShowHyphens Or _
                Not document.ActiveWindow.View.ShowHiddenText Or _
                Not document.ActiveWindow.View.ShowObjectAnchors _
            ) Then
                ' Example: ShowAll False, ShowTabs False and the other five True makes the Or
                ' group True, so this branch scores 0; with ShowAll True the whole condition is
                ' False whatever the other flags are, and the Else branch scores 100.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exc

        Finally
            document = Nothing
        End Try
        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Success path after a score of 100; the trace above records Ok rather than the response
        ' key.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores Office and the user's settings and closes files, stopping at the first step that
    ''' returns a non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            '-----------------------------------------------
            ' Remise en état des paramètres d'Office
            '-----------------------------------------------
            state = My.Component.TestComplete.CommonTasks(Resources, False)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the common tasks return None, closing the files left open in the working
                ' and source folders is still attempted; a failing close state takes precedence,
                ' otherwise None itself is returned. Other non-Ok states are returned without that
                ' attempt.
                If state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Tentative de fermeture des documents ouverts dans l'application Jalralor 
                    ' dans un dossier Source ou Working
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Me.Resources, False), Resources)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            Else

                'remise en etat du document
                My.Component.TestComplete.RestoreParamDocument(userParameters)

                'restauration du formulaire
                RestoreOptionsWord104()

                'fermeture du document de travail
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                'fermeture des autres fichiers
                state = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' RestoreParamDocument and RestoreOptionsWord104 run while the working file is
                ' still open, and CloseWorkingFile with index 1 returns no state, so
                ' CloseOtherFiles is the first step here that can stop the sequence.
                If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return state
                End If

                'remise en état des paramètres de l'utilisateur
                My.Component.TestComplete.RestoreUserParameters(userParameters)

                'Tentative de <fermeture des documents ouverts dans l'application Jalralor 
                'dans un dossier Source ou Working
                state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Me.Resources)
                ' The folder close runs only after the user parameters are restored, and a failure
                ' here stops before FinalTasks.
                If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return state
                End If

                'SF Elements communs
                state = My.Component.TestComplete.FinalTasks(Resources)
                ' FinalTasks is the last step; its failure is returned instead of the base state.
                If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return state
                End If

            End If
        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exc
        End Try
        ' Trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every restore and close step above returned Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Restauration du document Word
    ''' </summary>
    Private Sub RestoreOptionsWord104()

        ' This local variable shadows the document field, so the field is neither read nor changed
        ' here.
        Dim document As Microsoft.Office.Interop.Word.Document = Nothing
        Dim bClosedDoc As Boolean = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "RestoreOptionsWord104")
        Try
            ' Test d'un document ouvert. S'il n'y en a pas un nouveau est crée
            If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                ' With no document open there is no ActiveWindow to write to, so an invisible
                ' document is added (fourth argument False) and flagged in bClosedDoc so it is
                ' closed without saving at the end.
                document = ApplicationManager.Application.Documents.Add(, , , False)
                document.Activate()
                bClosedDoc = True
            End If

            ' Fermeture du mode aperçu après impression si nécessaire
            If ApplicationManager.Application.ActiveWindow.View.Magnifier Then
                ' Magnifier is True in print preview, which is left with the PrintPreviewClose
                ' command before the flags are written back.
                ApplicationManager.Application.ActiveDocument.CommandBars.ExecuteMso("PrintPreviewClose")
            End If

            ' Retour à l'affichage original
            ApplicationManager.Application.ActiveWindow.View.ShowTabs = showTabs
            ' The captured values are written back with ShowAll last, the reverse of InitComplete,
            ' where it was cleared first.
            ApplicationManager.Application.ActiveWindow.View.ShowSpaces = showSpaces
            ApplicationManager.Application.ActiveWindow.View.ShowParagraphs = showParagraphs
            ApplicationManager.Application.ActiveWindow.View.ShowHyphens = showHyphens
            ApplicationManager.Application.ActiveWindow.View.ShowHiddenText = showHiddenText
            ApplicationManager.Application.ActiveWindow.View.ShowObjectAnchors = showObjectAnchors
            ApplicationManager.Application.ActiveWindow.View.ShowAll = showAllMarks

            ' Fermeture eventuelle d'un document
            If bClosedDoc Then document.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

        Catch appException As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RestoreOptionsWord104")
            Throw
        Catch ex As Exception
            ' Wrapped with this step's own error number so a restore failure can be told apart
            ' from other TestComplete errors.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du restauration des paramètres", ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x8104_RestoreOptionsWord104_Error
            System.Diagnostics.Trace.TraceError("Error : " & exc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RestoreOptionsWord104")
            Throw exc
        Finally
            document = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "RestoreOptionsWord104")
    End Sub

#End Region

End Class
