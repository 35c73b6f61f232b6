' Runs one PowerPoint exercise through the plugin lifecycle. PreInit checks the application and
' saves the user's settings, Init copies the exercise file and opens it, InitComplete tags shapes
' and records a paragraph count on slide 3, PreTest checks the open presentation and finds the
' tagged text box, Test scores that box's text, and TestComplete restores the settings and closes
' files. The phases share state through fields set in that order (userParameters, presentation,
' numberParaggraphs, shapeState), so each phase relies on the earlier ones having run. Each phase
' returns early with the first non-Ok ready state from its helpers. It rethrows
' WindowsApplicationException unchanged and wraps any other exception with the phase's error
' number.
Option Explicit On
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Web
Imports System.Windows.Automation
Imports System.Windows.Forms
Imports icore = TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x6112 : Inherits AssignedUnitModel

#Region " Members "

#Region "Enumération du Numéro d'erreur"

    ''' <summary>
    ''' One consecutive error number per lifecycle phase, assigned to ErrorNumber when that phase
    ''' wraps an unexpected exception.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6112_PreInit_Error = 22492474
        AU2x6112_Init_Error = 22492475
        AU2x6112_InitComplete_Error = 22492476
        AU2x6112_PreTest_Error = 22492477
        AU2x6112_Test_Error = 22492478
        AU2x6112_TestComplete_Error = 22492479
    End Enum

#End Region

    ''' <summary>
    ''' Set in PreInit, passed to Init's SaveParamPresentation and FinalTasks, and read back by
    ''' TestComplete's restore calls, so PreInit must run before the other phases.
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Passed to TagShapeOk in PreTest; IsNumberparagraphOK and Test then read ShapeIndex from it
    ''' to reach the tagged shape on slide 3. TestComplete clears it.
    ''' </summary>
    Dim shapeState As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState

    ' Nombre de paragraphe dans la zone de texte à la création du document de test.
    Dim numberParaggraphs As Integer = 0

    ''' <summary>
    ''' Opened in Init and used by every later phase; TestComplete releases it in its Finally block.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region " Constructor "

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#Region "Path"

    ''' <summary>
    ''' Exposes the inherited pioPaths field typed as the PowerPoint Paths class; CType throws if
    ''' the stored object is of another type.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#End Region

#Region " Methods "


#Region "PreInit"

    ''' <summary>
    ''' Pré-initialisation du composant, permettant de vérifier 
    ''' un certain nombre de paramètres et de préparer la phase d'initialisation.
    ''' </summary>
    ''' <returns>Return True if PreInit succeed otherwise False</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from this method, early return or throw, pairs this start trace with a
        ' FinTrace call.
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim state As AssignedUnit.ReadyState

        Try

            ' The checks run in a fixed order and stop at the first non-Ok state. That state is
            ' returned as is, so the caller sees which check failed and nothing after it runs.
            state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return state

            End If

            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return state
            End If

            ' Runs before the settings are saved, so whatever it prepares is in place when
            ' SaveParamApplication captures the application parameters.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Save Params
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            state = My.Component.PreInit.FinalTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return state
            End If
        Catch ex As WindowsApplicationException
            ' Exceptions already of the framework type pass through unchanged, keeping their own
            ' error number; only other exceptions are wrapped below.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Wrapping keeps the original exception as inner exception and tags it with the
            ' PreInit error number, so logs can tell which phase failed.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_PreInit_Error)

            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok; the base class then decides the final ready
        ' state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "init"

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Try

            ' Common tasks
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

                Return state
            End If

            ' Copies the source file named by File_SourceName_1 from the source folder into the
            ' destination folder under the name File_DestinationName_1. The open call below then
            ' loads it from the working path built from that same name.
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)


            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' The application is activated before the file is opened, and the window is maximized
            ' only when Open returned a presentation.
            My.Component.ApplicationManager.Application.Activate()

            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Uses the userParameters saved in PreInit; if PreInit did not run, Nothing is passed
            ' here.
            My.Component.Init.SaveParamPresentation(userParameters)

            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim myException As WindowsApplicationException
            myException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_Init_Error)

            Trace.TraceError("Error : " + myException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw myException
        Finally
            ' The copy descriptors are cleared on every exit path, including the rethrows above.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        ' The base Init result is returned only after the copy, open and final tasks all finished
        ' without an exception.
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Initialisation complémentaire du composant.
    ''' </summary>
    ''' <returns>Return True if InitComplete succeed otherwise False</returns>
    ''' <remarks>Projet : </remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' Switches to normal view on slide 3 before tagging, since the tagging and paragraph
            ' count below both work on slide 3.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Tags the shapes on slide 3 of the active presentation; PreTest's TagOk and
            ' TagShapeOk later check for these tags.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)

            ' Records the paragraph count of shape 2 on slide 3 at setup time; PreTest compares
            ' the tagged shape's current count against this value.
            numberParaggraphs = My.Component.ApplicationManager.Application.ActivePresentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs().Count

            ' Saves the tagged presentation through the ribbon command, so the tags and starting
            ' state are stored in the working file.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_InitComplete_Error)

            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myException
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Pré-test du composant.
    ''' </summary>
    ''' <seelso cref="AU101"> En cas de corrections de l'éditeur, le test ne sera pas lancé. 
    ''' C'est ce qui fera la différence avec le Test dans la séquence.</seelso>
    ''' <returns>Return True if PreTest succeed otherwise False</returns>
    ''' <remarks>Projet : </remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' ReadyState.Fail will stop test perfom. in order to set corrections.

            'renvoie vers la classe "ComponentTools" les états possibles des actions demandées. 

            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' The application is activated before the presentation is looked up, so the following
            ' checks run against the foreground window.
            My.Component.ApplicationManager.Activate(False)

            ' Selectionner l'objet à traiter.
            ' Si l'application ou le document ne sont pas ouverts alors renvoie une erreur.
            state = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If


            state = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Commentaire : vérifier que les tags JALRALOR existent
            state = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Commentaire : Vérifier la diapositive que le tag doit manipuler.
            state = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Commentaire : Vérifier que la zone de texte avec le tag JALRALOR2 est présente et activer la zone.
            state = My.Component.PreTest.TagShapeOk(Me.Resources, presentation, 3, "JALRALOR2", shapeState, False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

            ' Vérifier que le nombre de paragraphe présent dans la zone de saisie est le même que celui qui a été copié
            state = My.Component.PreTest.IsNumberparagraphOK(Me.Resources, Me.presentation, 3, shapeState.ShapeIndex, numberParaggraphs)
            ' A mismatch with the count stored in InitComplete stops the phase before Test runs.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If


            ' Common Tasks
            state = My.Component.PreTest.FinalTasks(Me.Resources)
            ' Only when all checks pass does PreTest fall through to the base class result.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_PreTest_Error)

            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"


    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ShapeIndex As Integer = 0
        Dim textFrame1 As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' The ByRef result is replaced before the Try block, so the caller always gets a new
        ' Result even when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ShapeIndex = Me.shapeState.ShapeIndex
            textFrame1 = presentation.Slides(3).Shapes(ShapeIndex).TextFrame

            ' Vérifier 
            ' Si la zone de texte est vide ou elle contient que le tag JALRALOR2 alors effectuer la correction
            ' début de correction

            If textFrame1.TextRange.Lines(2, 1).Length = 1 Or textFrame1.TextRange.Lines(2, 1).TrimText().Text = "" Then

                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier si la première ligne est exactement identique à la ligne d'origine
            If textFrame1.TextRange.Lines(2, -1).Text.ToLower() = (Resources.GetStringValue("Var_TextLine1").ToLower() & ControlChars.Cr) Then

                ' The match is case-insensitive and includes the trailing carriage return
                ' PowerPoint keeps at the end of each paragraph line. If Var_TextLine1 were
                ' "Alpha", text "ALPHA" followed by Cr would match and give response B.
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifier que la ligne 1 est la ligne 2
            If textFrame1.TextRange.Lines(2, 1).Text.ToLower() <> (Resources.GetStringValue("Var_TextLine2").ToLower() & ControlChars.Cr) Then

                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_C").Replace("#1", textFrame1.TextRange.Lines(2, 1).TrimText().Text)

                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when none of the three checks above matched.
            result.Score = 100

            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_Test_Error)

            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myException
        Finally
            textFrame1 = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' On réinitialise et si on a la une erreur.
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When common tasks do not succeed, the normal closing steps are skipped. Only a
            ' Fail state also closes every file in the Jalralor folders. Every non-success
            ' state still restores the application settings before returning.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Bien  tester si la présentation active est celle qui a été ouverte par JALRALOR.
                ' La meilleur stratégie est de fermer tous les documents JALRALOR_.*

                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' This branch runs only when CommonTasks returned None: it closes all files in
                    ' the working and template folders. A failed close is returned in place of the
                    ' original state, after the settings are restored.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState

                    End If
                End If

                ' All other non-Ok states skip the close and only restore the application settings
                ' before returning the CommonTasks state.
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return state

                ' End of Common tasks
            End If

            ' On the normal path, presentation settings are restored before the working file is
            ' closed, while it is still open.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Fermer le fichier d'exercice
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)


            ' Fermer les fichiers de sorties
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Returning here skips the later RestoreParamApplication call and the remaining close
            ' steps.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return state

            End If

            ' récupérer les paramètres utilisateur liés à l'application
            ' (si on les a changés) et cela sans fermer d'application
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Ferme toutes les présentations à l'exception de celles qui sont masquées
            ' Ferme  tous les fichiers Templates dans les chemins \JALRALOR 
            ' physiquement dans Mes documents\"section"
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Closing the working and template folder files comes after the application settings
            ' are restored.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If


            ' Cette opération doit être faite à la fin car il y a un problème avec les présentations masquées.
            My.Component.TestComplete.QuitAppForHiddenPresentation()


            ' FinalTasks runs only after the hidden-presentation quit.
            state = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim myException As WindowsApplicationException
            myException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            myException.ErrorNumber = CInt(enuExceptionNumber.AU2x6112_TestComplete_Error)

            Trace.TraceError("Error : " + myException.ToString())

            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw myException

        Finally
            ' TRADUCTION : Free Member objects here.
            Me.presentation = Nothing
            ' Runs on every exit, including the early returns, so a later Test or PreTest needs
            ' Init and PreTest to run again to set these fields.
            Me.shapeState = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function


#End Region

#End Region

End Class
