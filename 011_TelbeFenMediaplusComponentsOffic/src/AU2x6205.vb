' Grades a PowerPoint exercise by running a fixed sequence of phases on one working copy of a
' presentation. PreInit checks that the application is ready and saves its settings. Init copies
' the source file, opens it and saves presentation settings. InitComplete tags slide 3 and its
' layouts and records a paragraph count. PreTest checks that the file still matches that baseline,
' Test scores the paragraph alignment on slide 3, and TestComplete restores settings and closes
' files. The phases share state through private fields, so they must run in this order: each phase
' reads fields that an earlier phase filled.
Imports System.Windows.Forms

Imports Ppt = Microsoft.Office.Interop.PowerPoint
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Assigned unit whose phase overrides each trace their entry and exit in pairs. Each rethrows a
''' WindowsApplicationException unchanged, and wraps any other exception in one that carries a
''' phase-specific number from enuExceptionNumber.
''' </summary>
Friend Class AU2x6205
    Inherits AssignedUnitModel

#Region "Enums"
    ''' <summary>
    ''' Enumèration des numéros d'exception de la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own number, so a wrapped error shows which phase failed; the numbers
        ''' are consecutive, one per overridden method plus CheckLayout.
        ''' </summary>
        AU2x6205_PreInit_Error = 22492569
        AU2x6205_Init_Error = 22492570
        AU2x6205_InitComplete_Error = 22492571
        AU2x6205_PreTest_Error = 22492572
        AU2x6205_Test_Error = 22492573
        AU2x6205_TestComplete_Error = 22492574
        AU2x6205_CheckLayout_Error = 22492575
    End Enum
#End Region

#Region "Variables"
    ''' <summary>
    ''' Settings captured in PreInit and filled further in Init and InitComplete (NumberParagraph).
    ''' PreTest compares against them and TestComplete restores from them, so this must not be
    ''' replaced between phases.
    ''' </summary>
    Private savedParameters As UserParameters
    ''' <summary>
    ''' Count returned by TagDesignSM in InitComplete, later handed to IsSlideMasterOK in PreTest as
    ''' the baseline to compare with.
    ''' </summary>
    Private shapeCount As Integer = 0
    ''' <summary>
    ''' Value returned by TagSlideMasterLayout for slide 3's master layout in InitComplete; PreTest
    ''' passes it to IsSlideMasterOK.
    ''' </summary>
    Private shapeLayout As Integer = 0
    ''' <summary>
    ''' Starts as Nothing and is assigned nowhere in this class; it is passed to IsSlideMasterOK
    ''' before CheckLayout reads its shapes, so CheckLayout needs a non-null layout by then.
    ''' </summary>
    Private customlayout As Ppt.CustomLayout = Nothing
    ''' <summary>
    ''' Shape state for the tagged shape on slide 3, handed to TagShapeOk in PreTest; its ShapeIndex
    ''' is then used by the paragraph count check and by Test to locate the shape.
    ''' </summary>
    Private shapeStateJALRALOR2_3 As Tag.ShapeState
    ''' <summary>
    ''' Presentation opened in Init and used by every later phase; TestComplete clears it in its
    ''' Finally block.
    ''' </summary>
    Private presentation As Ppt.Presentation = Nothing
#End Region

#Region "Propriétés spécifiques à l'AU"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base class's pioPaths field; CType throws InvalidCastException if that
    ''' field holds a different Paths type.
    ''' </summary>
    Protected Property Paths As Office.V2013.Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(value As Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PRE-INIT"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every return path below calls FinTrace first, so each DebutTrace is matched by exactly
        ' one FinTrace.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The checks run in sequence and stop at the first non-Ok state; a later step never runs
        ' if the application is missing or a dialog box is open.
        Try

            'LES PRECONTROLES
            '-----------------------------------------------------Contrôle de la présence de l'application attendue
            Dim state As ReadyState = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returning the helper's state lets the caller act on the reason (for example, asking
            ' the user to close a dialog) instead of treating it as an exception.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            '---------------------------------------------- Contrôle de la présence de boites de dialogue des applications
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'LES TACHES COMMUNES
            Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'SAUVEGARDE DES PARAMETRES * PARAMETRES DE L'APPLICATION 
            savedParameters = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.SaveParamApplication(Resources)

            'LES TACHES FINALES
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw with no argument rethrows the same exception, keeping its error number and
            ' stack for the caller.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped once, with the inner exception kept, so callers only
            ' ever receive WindowsApplicationException from this phase.
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_PreInit_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The result comes from the base implementation only when every check above returned Ok.
        Return MyBase.PreInit

    End Function
#End Region

#Region "INIT"
    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear them on every exit.
        Dim filesInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim foldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Try

            'LES PRECONTROLES

            'LES TACHES COMMUNES
            Dim state As ReadyState = Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'LES TACHES SPECIFIQUES A L'UNITE
            '------------------------------------------------------------------------- Copie fichier de reponse/Source pour
            'le déplacer du dossier Source vers le dossier workingDirectory
            foldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Builds a one-file copy job from the source folder into the folder given by
            ' Paths(Resources), renaming File_SourceName_1 to File_DestinationName_1.
            foldersInfos.SourceFolder = Paths.SourceFilePath
            foldersInfos.DestinationFolder = Paths(Resources)
            filesInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            foldersInfos.FileInfosList.Add(filesInfos)
            ' The copy must finish before Open below, which opens the destination name inside the
            ' working folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)

            'ACTIVATION DE POWERPOINT 
            Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Activate()
            'ACTIVATION PRESENTATION 
            presentation = Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Maximising is skipped if Open returned Nothing; the presentation settings are still
            ' saved afterwards.
            If Not presentation Is Nothing Then
                Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Ppt.PpWindowState.ppWindowMaximized
            End If
            'Sauvegarde des paramètres presentation
            Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.SaveParamPresentation(savedParameters)

            'LES TACHES FINALES
            Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths, savedParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_Init_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppExcept
        Finally
            ' Runs on success, on return and on exception alike, dropping the local copy-job
            ' objects.
            foldersInfos = Nothing
            filesInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "INIT COMPLETE"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Helpers created for this phase only and released in Finally.
        Dim tagHelper As New Tag()
        Dim commonHelper As New Tools.Common()
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Expects presentation to have been set by Init; every call below reads slide 3 of it.
            Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.CommonTasks(presentation)
            'Activer la diapositive

            Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.ActiveSlide( _
            Ppt.PpViewType.ppViewNormal, _
            3, _
            True)

            'Tagger la diapositive
            Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.TagShapes(presentation, 3, False)
            'Tag les designs masters
            shapeCount = tagHelper.TagDesignSM(presentation, 0)
            'Tag le SlideMaster de la diapositive 3
            shapeLayout = tagHelper.TagSlideMasterLayout(commonHelper.GetMasterCustomLayout(presentation.Slides(3).CustomLayout.Name, presentation, 1))
            'Sauvegarde du nombre de paragraphes
            savedParameters.NumberParagraph = presentation.Slides(3).Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count


            'Save the Powerpoint
            Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'TACHES FINALES
            Dim state As ReadyState = Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_InitComplete_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw AppExcept
        Finally
            tagHelper = Nothing
            commonHelper = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#Region "PRE-TEST"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'LES PRECONTROLES

            'Tâches Communes
            Dim state As ReadyState = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Activation de winPowerPoint
            Office.V2013.Powerpoint.AssignedUnits.My.Component.ApplicationManager.Activate(False)
            'Tâches Communes
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'LES TACHES COMMUNES
            'Y a t'il une presentation active ?
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.TagOk(Resources, presentation)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Slide count check; the same number 5 is passed to IsSlideMasterOK below.
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'LES TACHES SPECIFIQUES A L'UNITE
            'Contrôle la présence du tag du shape
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.TagShapeOk(Resources, presentation, 3, "JALRALOR2", shapeStateJALRALOR2_3, False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'S'assure que le nombre de paragraphes est OK
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 3, shapeStateJALRALOR2_3.ShapeIndex, savedParameters.NumberParagraph)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' SlideMaster OK 
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsSlideMasterOK(Resources, presentation, shapeCount, 3, 5, customlayout, shapeLayout)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' CheckLayout OK
            state = CheckLayout(Resources, presentation, customlayout)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'LES TACHES FINALES
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_PreTest_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw AppExcept
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A fresh Result is assigned before any check, so the caller never sees a result left over
        ' from an earlier run.
        result = New Interfaces.AssignedUnit.Result
        Dim tf As Ppt.TextFrame = Nothing
        Dim iCounter As Integer
        Try
            ' Uses the shape index found by TagShapeOk, not a fixed index, so the shape is found
            ' even if the shape order changed.
            tf = presentation.Slides(3).Shapes(shapeStateJALRALOR2_3.ShapeIndex).TextFrame
            ' Checks run in a fixed order: paragraph 8, then 9, then 1 to 7. The first failure
            ' sets a score of 0 and its own message, so only one message is ever reported.
            If tf.TextRange.Paragraphs(8).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer still returns Ok; the grade goes back through result, and the
                ' ReadyState only reports whether the test could run.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If tf.TextRange.Paragraphs(9).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignRight Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Exit For leaves iCounter at the first paragraph that is not left-aligned; if all
            ' seven are left-aligned, the loop ends with iCounter = 8.
            For iCounter = 1 To 7
                If tf.TextRange.Paragraphs(iCounter).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignLeft Then Exit For
            Next
            ' Example: paragraph 4 centred stops the loop at iCounter = 4, which is below 8, so
            ' Response_C is chosen; all seven left-aligned leaves 8 and the check passes.
            If iCounter < 8 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when paragraphs 8 and 9 are right-aligned and paragraphs 1 to 7 are
            ' left-aligned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_Test_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw AppExcept
        Finally
            tf = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TEST COMPLETE"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' ------------------------------------------------ LES TACHES COMMUNES
            ' ------------------------------------------------ Sauvegarde du fichier de reponse
            ' ------------------------------------------------ Copie du fichier de reponse/evalue dans le dossier de l'evalue
            Dim state As ReadyState = Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' None leads to closing every file in the working and template folders before the
                ' application settings are restored. Other non-Ok states only restore the
                ' application settings.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer le document source pour libérer le fichier 'response'
                    Dim closeState = Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Settings are restored even when closing fails, so the user's environment
                        ' is put back before the failure is returned.
                        Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(savedParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                'Restauration de l'environnement utilisateur
                Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(savedParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restauration env utilisateur
            '------------------------------------------------- Restauration des paramètres presentation
            Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamPresentation(savedParameters)
            ' --------------------------------------------- Fermer le document source pour libérer le fichier 'response'
            Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' If other files cannot be closed, the phase returns here, before the application
            ' settings restore below.
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            '------------------------------------------------ Restauration des paramètres application
            Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(savedParameters)

            'LES TACHES SPECIFIQUES A L'UNITE
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Me.Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Quits the application for a hidden presentation before the final tasks run.
            Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.QuitAppForHiddenPresentation()
            state = Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim AppExcept As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            AppExcept.ErrorNumber = enuExceptionNumber.AU2x6205_TestComplete_Error
            Trace.TraceError("Error : " & AppExcept.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppExcept
        Finally
            ' Finally also runs on each early Return above, so these fields are cleared on every
            ' exit from this phase; a new run must go through Init and PreTest again to fill them.
            presentation = Nothing
            shapeStateJALRALOR2_3 = Nothing
            customlayout = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function
#End Region

#Region "Fonctions spécifiques"
    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message if the layout body or the master body
    ''' style was changed from left alignment, and Ok otherwise.
    ''' </summary>
    Private Function CheckLayout(ByVal resourceManager As V1.ResourceManager, ByVal presentation As Ppt.Presentation, ByVal layout As Ppt.CustomLayout) As ReadyState
        ' Cette fonction vérifie si le layout a été modifié
        Dim mbc As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "CheckLayout")
        Try
            ' The message box content is built before the check, so both returns carry it, though
            ' only the restart state needs it.
            With mbc
                .Message = resourceManager.GetStringValue("General_Message_N")
                .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With
            ' VB's Or does not short-circuit, so all four alignment reads are evaluated even when
            ' the first differs; an error in any read goes to the Catch below. The test covers
            ' paragraphs 1 and 2 of layout shape 2 and of the master's body text style; any one
            ' not left-aligned triggers the restart.
            If _
              layout.Shapes(2).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignLeft Or _
                presentation.SlideMaster.TextStyles(Ppt.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(1).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignLeft Or _
              layout.Shapes(2).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignLeft Or _
                presentation.SlideMaster.TextStyles(Ppt.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(2).ParagraphFormat.Alignment <> Ppt.PpParagraphAlignment.ppAlignLeft Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, mbc)
            End If
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout", "OK")
            ' Ok lets PreTest go on to its final tasks.
            Return New ReadyState(ReadyState.EnuReadyState.Ok, mbc)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw
        Catch ex As Exception
            Dim wae = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckLayout", ex)
            wae.ErrorNumber = enuExceptionNumber.AU2x6205_CheckLayout_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckLayout")
            Throw wae
        End Try

    End Function
#End Region


End Class
