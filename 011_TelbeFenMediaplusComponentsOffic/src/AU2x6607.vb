' Runs a graded PowerPoint exercise as a sequence of overridden phases: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the application and saves its
' settings into userParameters. Init copies the exercise file into the working folder and opens it
' into the presentation field. InitComplete prepares slide 4 and saves, and PreTest checks that
' the same presentation is still open and active. Test scores the comments and notes on slide 4,
' and TestComplete restores the saved settings and closes the files. The two fields carry state
' across phases, so the phases must run in that order; each phase returns early with a non-Ok
' ready state when a helper reports one.
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU2x6607
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit and read back by Init and TestComplete, so PreInit
    ''' must run before either of them for the saved settings to exist.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy, used by InitComplete, PreTest and Test, and cleared in
    ''' TestComplete's Finally block. After TestComplete, only a new Init makes it usable again.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


    ''' <summary>
    ''' Error numbers written to wrapped exceptions, one per phase. Only the first value is
    ''' explicit, so each later member is one more than the previous one: Init_Error is 22493099,
    ''' and so on up to TestComplete_Error at 22493103.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6607_PreInit_Error = 22493098
        AU2x6607_Init_Error
        AU2x6607_InitComplete_Error
        AU2x6607_PreTest_Error
        AU2x6607_Test_Error
        AU2x6607_TestComplete_Error
    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Gives the inherited pioPaths field a typed view as the PowerPoint Paths type. CType passes
    ''' Nothing through unchanged and throws InvalidCastException if pioPaths holds an incompatible
    ''' object.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property


#Region "PreInit"
    ''' <summary>
    ''' Checks that the application is installed and that no dialog box is open. It then runs the
    ''' shared preparation and saves the application settings. Only when every check is Ok does it
    ''' fall through to MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' DebutTrace here is paired with a FinTrace on every exit path below, including the early
        ' returns and both Catch blocks.
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            '---------------------------------------------------------------------------
            'Tests Applicatif
            '---------------------------------------------------------------------------


            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.isApplicationInstalled(Resources)
            ' An early return hands the helper's own state to the caller and skips MyBase.PreInit,
            ' so the remaining checks never run.
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If


            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' The Nothing passed as the last argument is the only difference from the other
            ' arguments, which all come from this unit's Resources and Paths.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            ' Must happen before Init and TestComplete, which pass userParameters on to
            ' SaveParamPresentation, FinalTasks and the Restore helpers.
            userParameters = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.SaveParamApplication(Resources)

            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.FinalTasks(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's message and error number, logged
            ' through Trace.TraceError and then thrown. The caller therefore only ever sees
            ' WindowsApplicationException.
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_PreInit_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exWindows
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region


#Region "Init"
    ''' <summary>
    ''' Copies the exercise's source file into the destination folder and opens that copy in
    ''' PowerPoint. It then saves the presentation parameters and runs the shared final tasks. The
    ''' opened presentation is kept in the presentation field for the later phases.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fichierInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim DossierInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            ' A non-Ok state from the shared init tasks stops the phase before any file is copied.
            Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.CommonTasks(Resources, Paths)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return readyState
            End If

            ' The copy goes from Paths.SourceFilePath into the folder Paths(Resources) returns.
            ' The file is File_SourceName_1 from the resources, renamed to File_DestinationName_1
            ' at the destination.
            DossierInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            DossierInfos.SourceFolder = Paths.SourceFilePath
            DossierInfos.DestinationFolder = Paths(Resources)

            fichierInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            DossierInfos.FileInfosList.Add(fichierInfos)

            ' The working file must exist before Open below, which opens it by its destination
            ' name through Paths.WorkingFile.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(DossierInfos, False)

            '2)Ouverture du fichier présentation

            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Activate()
            ' The three tri-state arguments map to Presentations.Open's ReadOnly, Untitled and
            ' WithWindow parameters. The copy therefore opens editable, keeps its file name as
            ' title and gets a visible window.
            presentation = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation. Otherwise the field
            ' stays Nothing, and later phases that use it will fail.
            If Not presentation Is Nothing Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If


            ' Relies on userParameters having been set in PreInit.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.SaveParamPresentation(userParameters)
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths, userParameters)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_Init_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exWindows
        Finally
            ' Runs on success and on failure alike, releasing the local folder and file
            ' descriptors.
            DossierInfos = Nothing
            fichierInfos = Nothing
        End Try
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Readies the opened presentation for the exercise. It runs the shared tasks, hides the
    ''' Comments command bar and shows slide 4 in normal view. It then tags that slide's shapes and
    ''' saves, and returns the shared final tasks' state if that state is not Ok.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try

            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.CommonTasks(presentation)


            ' The bar is hidden only when it is currently visible, so an already hidden bar is
            ' left alone.
            If TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars("Comments").Visible = True Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars("Comments").Visible = False
            End If

            ' Index 4 is the same slide that Test later reads through presentation.Slides(4).
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            ' The argument is ActivePresentation rather than the presentation field, so this
            ' relies on the file opened in Init still being the active one.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.TagShapes(TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActivePresentation, 4, False)


            ' Saves the active presentation through the ribbon's FileSave command, so the changes
            ' made above are written to the working file.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_InitComplete_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exWindows
        End Try

        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Checks the application state before grading. Each step stops the phase when it is not Ok:
    ''' the shared tasks, bringing the application to the front, locating the presentation and
    ''' confirming it is active. The tag check, the slide check against slide 4 and the final tasks
    ''' follow.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If


            '   vérification du focus (pour fermer une boite de dialogue ouverte par l'utilisateur sur l'application.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Activate(False)

            '------------------------------------------
            'Etapes spécifiques à l'outil
            '------------------------------------------

            'Etape : Recupérer les informations liées au fichier présentation
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' Any failing step returns its own state at once, so later checks such as
            ' IsPresentationActive only run on a presentation that GetPresentation accepted.
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If


            'Etape : Vérifier si le fichier est le fichier actif
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Si un "TAG" est présent dans le "Master" (l'utilisateur a supprimé les commentaires directs sur la présentation) alors on dépose un tag "Accepté"
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.TagOk(Resources, presentation)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Passes 4, the slide index also used by InitComplete and Test.
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.FinalTasks(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_PreTest_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exWindows
        End Try
        ' Reached only when every step returned Ok, and only then is MyBase.PreTest called.
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades slide 4 and writes the outcome into result. A failed rule still returns an Ok ready
    ''' state, with Score 0 and the message for that rule. The Ok state says the phase ran, not that
    ''' the answer passed. Score 100 with the HtmlWellDone message is set only when every rule
    ''' passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim diapo As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim tag As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag = New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag()
        Dim lngDebutBoucle As Integer = 0, lngFinBoucle As Integer = 0, n As Integer

        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' A fresh Result is assigned before the Try, so the caller's ByRef variable is replaced
        ' even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        ' Fetches slide 4 and visits its shapes from 1 to Shapes.Count. Each shape whose
        ' "Identite" tag reads empty adds one to lngDebutBoucle and records its index in
        ' lngFinBoucle. A slide with no shapes leaves both at 0.
        Try
            '------------------------------
            'Etapes Spécifiques à l'outil
            '------------------------------

            ' etape : Récupération du fichier Source 
            diapo = presentation.Slides(4)      ' défini dans le cahier des charges

            ' etape : recherche de la diapo contenant la reformulation + Parcourt des formes
            For n = 1 To diapo.Shapes.Count
                ' The inner Try makes a shape whose tag lookup throws ArgumentOutOfRangeException
                ' count the same as an empty tag. Other exceptions go to the outer handlers.
                Try
                    If diapo.Shapes(n).Tags.Item("Identite") = String.Empty Then
                        lngDebutBoucle = lngDebutBoucle + 1
                        lngFinBoucle = n
                    End If

                Catch excep As System.ArgumentOutOfRangeException
                    ' Example: six shapes where shapes 3 and 6 have an empty or missing "Identite"
                    ' tag give lngDebutBoucle = 2 and lngFinBoucle = 6.
                    lngDebutBoucle = lngDebutBoucle + 1
                    lngFinBoucle = n    'On stocke une variable afin de récupérer la position dans le cas d'une zone de texte vu qu'elle ne contient pas de tag
                End Try
            Next

            '1°) Système d'alerte de la reformulation n°1 :
            If lngDebutBoucle <> 0 Then
                ' Rule 1: any counted shape, even a single one, fails the test with
                ' Html_Response_B before the notes or comments are examined.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '2°) Système d'alerte de la reformulation n°2 :
            If diapo.NotesPage.Count > 0 AndAlso diapo.NotesPage.Item(1).Shapes.Count > 1 Then
                ' The condition above guards this index. Shapes(2) is read only when the first
                ' notes page exists and holds at least two shapes. Any non-empty text in that
                ' shape fails with Html_Response_A.
                If diapo.NotesPage.Item(1).Shapes(2).TextFrame.TextRange.Text <> String.Empty Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            '3°) Système d'alerte du Commentaire n°1 :
            If diapo.Comments.Count = 0 Then
                ' Rule 3: a slide with no comment fails with Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '4°) Système d'alerte du Commentaire n°2 :
            If diapo.Comments.Count > 1 Then
                ' Rule 4: more than one comment fails with Html_Response_D. After rules 3 and 4,
                ' exactly one comment remains, which makes Comments.Item(1) below a valid index.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '5°) Système d'alerte du Commentaire n°3 :
            If diapo.Comments.Item(1).Text = String.Empty Then
                ' Rule 5: the single comment must carry text, or the result is Html_Response_E.
                ' For example, one comment reading "ok", no untagged shapes and empty notes reach
                ' the success branch below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only path to a full score; every earlier rule returns before this line.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_Test_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            'throw d'une exception
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exWindows
        Finally
            ' Runs on the early rule returns as well as on exceptions, dropping the slide
            ' reference.
            diapo = Nothing
            tag = Nothing
        End Try
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Tears down the exercise. On success it restores the presentation parameters and closes the
    ''' working file and other files. It then restores the application settings, closes all files in
    ''' the working and template folders, quits PowerPoint for a hidden presentation and runs the
    ''' final tasks. Any non-Ok step returns its state immediately.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Dim readyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers the folder close below. Any other non-Ok state goes
                ' straight to restoring the application settings.
                If readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When CommonTasks ends with failure, all files in the folders from
                    ' Paths(Resources) and Paths.TemplateFolder(Resources) are closed first.
                    ' If that close fails, the application settings are restored and its state
                    ' is returned.
                    Dim readyState2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' Both branches restore the application settings before returning, whether the
                    ' folder close succeeded or not. A successful close falls through to the
                    ' restore below and returns the original CommonTasks state.
                    If readyState2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)
                        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return readyState2
                    End If
                End If
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' Presentation parameters are restored before the working file is closed, while it is
            ' still open.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamPresentation(userParameters)
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' A failure here returns before RestoreParamApplication, so the application settings
            ' are restored on this path only by the earlier CommonTasks branch, not here.
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)
            ' Same folder close as in the None branch, run here after the application settings are
            ' restored.
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If


            ' Runs only after the folders were closed successfully, just before the shared final
            ' tasks.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.QuitAppForHiddenPresentation()
            readyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources, Paths)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindows As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            exWindows.ErrorNumber = enuExceptionNumber.AU2x6607_TestComplete_Error
            ' log de l'erreur (exwindows.Tostring contient toutes les informations de l'exception
            Trace.TraceError("Error : " & exWindows.ToString())
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exWindows
        Finally
            ' Clears the presentation on every exit, including early returns and exceptions. A
            ' Test run after this without a new Init would fail on presentation.Slides and be
            ' reported with Test_Error.
            presentation = Nothing
        End Try
        ' Reached only when every step returned Ok, which is the only path that calls
        ' MyBase.TestComplete.
        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")


        Return MyBase.TestComplete()
    End Function
#End Region

End Class
