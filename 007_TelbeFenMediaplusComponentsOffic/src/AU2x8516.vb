#Region "Imports"


Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Tag
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common
Imports Microsoft.Office.Interop
Imports System.Windows.Automation

Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.ComponentProxy.ApplicationManager


#End Region

Class AU2x8516
    Inherits AssignedUnitModel

#Region "Declaration des variables et des contantes"

#Region "Exceptions Ids"

    ''' <summary>
    ''' One number per lifecycle phase, so the ErrorNumber of a wrapped exception tells which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        'Exceptions techniques    --> 74xyzzzz            '   74kxyzzzz
        AU2x8516_preinit_error = 74532021
        AU2x8516_init_error = 74532022
        AU2x8516_initcomplete_error = 74532023
        AU2x8516_pretest_error = 74532024
        AU2x8516_test_error = 74532025
        AU2x8516_testcomplete_error = 74532026
    End Enum

#End Region

#Region "Constants"

    ' Pour cette opération avec le fichier Plaquette.pptm

    ' L'utilisateur doit faire apparaître le plus simplemet possible 	les 2 blocs de texte JALRALOR1 et JALRALOR2	

#End Region

#Region "Structures"

#End Region

#Region "Variables"


    ''' <summary>
    ''' Captured in PreInit, then passed to Init and restored in TestComplete. It must hold its
    ''' value from PreInit through TestComplete.
    ''' </summary>
    Private savedUserParameters As UserParameters

    ''' <summary>
    ''' Filled during PreTest, read in Test for ShapeIndex and cleared in TestComplete.
    ''' </summary>
    Private shapeStateJALRALOR1 As ShapeState
    Private shapeStateJALRALOR2 As ShapeState

    ' Variable qui sera intanciée lors de l'ouverture du fichiers  
    'Cette variable est déclarée en private car elle doit être accessbile par toutes les procédure de la classe

    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    'variable referençant l'onglet animation

    Private tabAnimation As AutomationElement = Nothing

    'Variable informant si l'utilisateur a modifié la vue de powerpoint

    Private isInitialViewModified As Boolean = False

    'Variable informant si l'utilisateur voit le volet animation

    Private isAnimationPaneVisible As Boolean = False

    'Variable informant si l'onglet animation est sélectionné

    Private isTabAnimationSelected As Boolean = False


#End Region

#End Region

#Region "Cycle vie"

#Region "Identité"

    'Chaque AW doit avoir un Guid fixe

    Public Overrides ReadOnly Property Guid() As System.Guid

        'à chaque declaration du guid , remplacer les X par 0
        Get
            Return Nothing
        End Get

    End Property

    'Chaque AW doit avoir des chemins
    Protected Shadows Property Paths() As Components.Office.V2016.Powerpoint.Component.Paths

        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get


        Set(ByVal value As Components.Office.V2016.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set


    End Property

#End Region

#Region "Pré-Init()"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")


        Try

            ' Each step returns None to continue. Any other state is returned at once and
            ' skips the remaining steps, including MyBase.PreInit.
            Dim ret As AssignedUnit.ReadyState

            'Test si POWERPOINT 2016 est installé(s) ----> sinon rendre la main sinon poursuivre

            ret = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ret

            End If

            'Test si des bôites de dialogues POWERPOINT 2016 sont ouvertes ----> sinon rendre la main sinon poursuivre

            ret = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ret

            End If


            'Tache commune---> Puissance de calcul - Archivage des paramètres - Traget du process en cours, etc...
            'voir us VBA dans Common => Component.PreInit

            My.Component.PreInit.CommonTasks(MyBase.Resources.ApplicationProcessName, MyBase.Resources, Paths, Nothing)

            'Sauvegarde de la valeur du disaplayed user de l'utilisateur PPT 2016

            savedUserParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)


            'Tache finale commune-----.> ok qd pas d'echec


            ret = My.Component.PreInit.FinalTasks(MyBase.Resources)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ret

            End If



        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch exUnexpected As Exception

            ' Unexpected exceptions are wrapped with this phase's number. A
            ' WindowsApplicationException is rethrown with Throw, which keeps its number and
            ' stack trace.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_preinit_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init()"
    ''' <summary>
    ''' Copies the exercise file to the destination folder, opens it in PowerPoint and saves the
    ''' user's presentation parameters.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim copiedFileInfos As FileInfos = Nothing

        Try

            ' Same rule as PreInit: a state other than None from CommonTasks is returned
            ' before any file is copied.
            Dim ret As AssignedUnit.ReadyState

            'Tache commune---> Tests de puissance de calcul, General.Workingdirectoy, Prop essaieMax, Copy de "Jalralor_Menus.exe" et sa config, etc...

            ret = My.Component.Init.CommonTasks(MyBase.Resources, Paths)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ret

            End If


            'copy un fichier source de la sourceFilePath => sur dossier desktop			
            Dim copyFolderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(MyBase.Resources)}


            ' The copy uses the File_SourceName_1 and File_DestinationName_1 resources.
            ' openFile and PreTest look up the same destination key, so all three must name
            ' the same file.
            copiedFileInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            copyFolderInfos.FileInfosList.Add(copiedFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos)


            'activer PPT 2016
            My.Component.ApplicationManager.Application.Activate()

            'ouverture du fichier

            presentation = My.Component.Init.openFile("File_DestinationName_1", MyBase.Resources, Paths)


            If presentation IsNot Nothing Then
                'Fenetre PPT 2016 en mode maximisé

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized


            End If

            'Sauvegarde dans le registre de la valeur du displayed User  de l'utilisateur PPT ==> application de Disable2true


            My.Component.Init.SaveParamPresentation(savedUserParameters)

            'Tache finale commune-----.> ok qd pas d'echec

            My.Component.Init.FinalTasks(MyBase.Resources, Paths, savedUserParameters)


        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch exUnexpected As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_init_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ex

        Finally

            ' Released on every path, including failures.
            copiedFileInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete()"
    ''' <summary>
    ''' Prepares slide 1 of the opened file: normal view, tagged shapes and a forced save.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Order matters here: first the normal view and slide 1 are set, then the shapes
            ' of slide 1 are tagged, and only then does FileSave run. This way the saved copy
            ' already carries the tags.
            Dim ret As AssignedUnit.ReadyState

            'Tache commune---> Activate Application - DisplayAlert False - Optimistion ecran           

            My.Component.InitComplete.CommonTasks(presentation)

            'partie activation de la slide et view
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'flager le textbox
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'forcer la sauvegarde des modifs
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tache finale commune-----.> ok qd pas d'echec

            ret = My.Component.InitComplete.FinalTasks(MyBase.Resources, Paths)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return ret

            End If


        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch exUnexpected As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_initcomplete_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw ex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()


    End Function

#End Region

#Region "Pre-Test()"
    ''' <summary>
    ''' Checks that the learner's presentation is the expected file, with its tags, 8 slides and
    ''' both tagged text blocks on slide 1, before Test grades it. It may change the animation
    ''' view; isInitialViewModified records that change.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim retour As AssignedUnit.ReadyState
        Dim blnControl As Boolean = False

        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            'Tache commune 
            retour = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour

            End If


            'Activation de Powerpoint
            My.Component.ApplicationManager.Activate(False)

            'Obtient la présentation en cours d'utilisation
            retour = My.Component.PreTest.GetPresentation(MyBase.Resources, Paths, presentation, MyBase.Resources.GetStringValue("File_DestinationName_1"))

            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour
            End If

            'est ce que des animations sont visibles en mode normal
            If My.Component.PreTest.HasNumberAnimationsVisible(MyBase.Resources, presentation, tabAnimation, isAnimationPaneVisible, isTabAnimationSelected) Then
                ' Records that the animation display was changed, so the animation tab
                ' selection and the Custom Animation pane are restored afterwards.
                isInitialViewModified = True
            End If

            'la presentation en cours est elle la bonne?
            retour = My.Component.PreTest.IsPresentationActive(MyBase.Resources, presentation)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour

            End If

            'le tag est il present au niveau de l'objet
            retour = My.Component.PreTest.TagOk(MyBase.Resources, presentation)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour

            End If

            'verfier que le noombre de slides est de retour 8
            retour = My.Component.PreTest.SlidesOk(MyBase.Resources, presentation, 8)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour

            End If

            'le tag est il present au niveau de l'objet
            retour = My.Component.PreTest.TagShapeOk(MyBase.Resources, presentation, 1, "JALRALOR1", shapeStateJALRALOR1, True)
            ' Test later reads ShapeIndex from shapeStateJALRALOR1 and shapeStateJALRALOR2.
            ' Both shape checks must therefore pass before Test runs.
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour
            End If

            'le tag est il present au niveau de l'objet 
            retour = My.Component.PreTest.TagShapeOk(MyBase.Resources, presentation, 1, "JALRALOR2", shapeStateJALRALOR2, True)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour

            End If

            'vérifier que l'animation est visible en mode normal

            retour = My.Component.PreTest.AnimationVisibleOk(MyBase.Resources, presentation)

            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour
            End If

            'Tache finale commune---> Test de l'existence des applications rep JALRALOR AU, Blocage de"Jalralor_menus.exe"....

            retour = My.Component.PreTest.FinalTasks(MyBase.Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return retour
            End If

            ' Set only after every check returned None. Any early Return or exception leaves
            ' it False.
            blnControl = True


        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch exUnexpected As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_pretest_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ex

        Finally

            ' On success blnControl is True and the changed view is left in place for Test,
            ' whose Finally restores it. Only a failed or aborted PreTest restores it here.
            ' The restore reads tabAnimation and the two flags as left after
            ' HasNumberAnimationsVisible.
            If Not blnControl And isInitialViewModified Then

                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test()"
    ''' <summary>
    ''' Scores the animations on slide 1. JALRALOR1 needs one effect with the listed settings.
    ''' JALRALOR2 needs two effects, Fly then Wave. The whole sequence must be exactly those 3
    ''' in that order. The first failed check decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim numSlide_a_tester As Integer = 0
        Dim numSlide As Integer = 0
        Dim nbShapeJALRALOR As Integer = 0
        Dim nbOk As Integer = 0

        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' A new Result replaces whatever the caller passed, so every exit carries a fresh
        ' score and message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'on verifie si  l'animation "voler" a été affectée  plusieurs fois
            'Nb d'animation pour JALRALOR1 et 2
            Dim count As Integer = presentation.Slides(1).TimeLine.MainSequence.Count
            Dim effectIndexSearch As Integer = 1
            Dim nameShape As String = ""

            ' Walks the main sequence of slide 1 once and counts effects by the Identite tag
            ' of their shape. nbShapeJALRALOR counts JALRALOR1 and nbOk counts JALRALOR2. An
            ' effect whose shape carries neither value adds to neither counter.
            While effectIndexSearch <= count
                nameShape = presentation.Slides(1).TimeLine.MainSequence.Item(effectIndexSearch).Shape.Tags.Item("Identite")

                If nameShape = "JALRALOR1" Then

                    nbShapeJALRALOR += 1

                ElseIf nameShape = "JALRALOR2" Then

                    nbOk += 1
                End If

                effectIndexSearch += 1
            End While

            ' on verifie si l'utilisateur  a intégré une  animation 
            ' on conteste le nombre d'animation du blok JALRALOR1


            If nbShapeJALRALOR = 0 Then

                ' JALRALOR1 must carry exactly one effect: none gives Html_Response_SRF and
                ' more than one gives Html_Response_B. A wrong answer still returns readiness
                ' None with score 0. The mistake reaches the learner through the message, not
                ' as a readiness failure.
                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf nbShapeJALRALOR > 1 Then

                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'rapuuller les propriétés

            numSlide_a_tester = shapeStateJALRALOR1.ShapeIndex

            ' The legacy AnimationSettings of the JALRALOR1 shape must equal every listed
            ' value; the empty Then branch means pass. The entry effect is compared as a raw
            ' integer. And does not short-circuit, so every property is read even after a
            ' mismatch.
            With presentation.Slides(1).Shapes(numSlide_a_tester).AnimationSettings

                ' on verifie la valeur d'entry effect et les autres propriétés
                If CInt(.EntryEffect) = 3588 _
                And .TextLevelEffect = Microsoft.Office.Interop.PowerPoint.PpTextLevelEffect.ppAnimateByAllLevels _
                And .AnimateTextInReverse = Microsoft.Office.Core.MsoTriState.msoFalse _
                And .TextUnitEffect = Microsoft.Office.Interop.PowerPoint.PpTextUnitEffect.ppAnimateByParagraph _
                And .SoundEffect.Type = Microsoft.Office.Interop.PowerPoint.PpSoundEffectType.ppSoundNone _
                And .AfterEffect = Microsoft.Office.Interop.PowerPoint.PpAfterEffect.ppAfterEffectNothing Then


                Else

                    result.Score = 0

                    result.Message = MyBase.Resources.GetStringValue("Html_Response_C")

                    Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            End With

            'on verifie si l'animation cuoter  a été affectée 

            If nbOk = 0 Then

                ' JALRALOR2 must carry exactly two effects: none gives Html_Response_D and any
                ' other count gives Html_Response_E.
                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_D")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


            ElseIf nbOk <> 2 Then

                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_E")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else


                ' numSlide is set only on this branch. Every other branch above returned, so
                ' the order check below always has numSlide assigned.
                numSlide = shapeStateJALRALOR2.ShapeIndex

                'on vérifie les animations affectées sur la partie JALRALOR 2

                For index As Integer = 1 To presentation.Slides(1).TimeLine.MainSequence.Count


                    ' This loop matches effects to JALRALOR2 by comparing each effect's
                    ' display name with the shape's text, both trimmed and lowercased. The
                    ' counting loop above matched by the Identite tag instead.
                    If presentation.Slides(1).TimeLine.MainSequence.Item(index).DisplayName.Trim.ToLower = presentation.Slides(1).Shapes(numSlide).TextFrame2.TextRange.Text.ToLower.Trim Then

                        ' Entered with nbOk still at 2, so the first effect matched to
                        ' JALRALOR2 must be Fly. Passing sets nbOk to 1, which sends every
                        ' later match to the Wave check. Example: the sequence JALRALOR1, Fly,
                        ' Wave passes; JALRALOR1, Wave, Fly stops at the first match with
                        ' Html_Response_F.
                        If nbOk <> 1 Then


                            If presentation.Slides(1).TimeLine.MainSequence.Item(index).EffectType = Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectFly = False Then

                                result.Score = 0

                                result.Message = MyBase.Resources.GetStringValue("Html_Response_F")

                                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")

                                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                            Else

                                nbOk = 1

                            End If

                        Else

                            If presentation.Slides(1).TimeLine.MainSequence.Item(index).EffectType = Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectWave = False Then

                                result.Score = 0

                                result.Message = MyBase.Resources.GetStringValue("Html_Response_G")

                                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")

                                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

                            End If

                        End If

                    End If

                Next

            End If


            'on verifie si les animations on été bien copiée 

            If presentation.Slides(1).TimeLine.MainSequence.Count <> 3 Then

                ' The exact total of 3 also rejects effects on shapes whose Identite tag is
                ' neither JALRALOR1 nor JALRALOR2, since the counting loop ignored those.
                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_H")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf presentation.Slides(1).TimeLine.MainSequence.Item(1).DisplayName.Trim.ToLower = presentation.Slides(1).Shapes(numSlide_a_tester).TextFrame2.TextRange.Text.ToLower.Trim = False _
            Or presentation.Slides(1).TimeLine.MainSequence.Item(2).DisplayName.Trim.ToLower = presentation.Slides(1).Shapes(numSlide).TextFrame2.TextRange.Text.ToLower.Trim = False _
            Or presentation.Slides(1).TimeLine.MainSequence.Item(3).DisplayName.Trim.ToLower = presentation.Slides(1).Shapes(numSlide).TextFrame2.TextRange.Text.ToLower.Trim = False Then


                ' This branch is reached only when the sequence holds exactly 3 effects, so
                ' Item(1) to Item(3) exist. Each "x = y = False" reads as (x = y) = False,
                ' which means a mismatch. Or evaluates all three terms. The required order is
                ' the JALRALOR1 text first, then the JALRALOR2 text twice.
                result.Score = 0

                result.Message = MyBase.Resources.GetStringValue("Html_Response_I")

                Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_I")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else

                result.Score = 100
                result.Message = MyBase.Resources.HtmlWellDone

            End If


        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch exUnexpected As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_test_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw ex

        Finally

            'remettre la vue dans ou elle était avant
            If isInitialViewModified Then

                ' This Finally runs on every exit, including the scoring Returns above. The
                ' view the learner had before PreTest is therefore put back whatever the
                ' grade.
                If isTabAnimationSelected Then
                    DirectCast(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                End If

                My.Component.ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = isAnimationPaneVisible

            End If

        End Try


        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function
#End Region

#Region "Test-Complete()"
    ''' <summary>
    ''' Restores the user's parameters, closes the working and extra files, and clears the
    ''' per-run state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            Dim ret As AssignedUnit.ReadyState

            'Tache commune----> Affectation du RealeaseMouse----> Activity enfermée dans le TRY/CATCH
            ret = My.Component.TestComplete.CommonTasks(MyBase.Resources)

            'gerer le mécanisme de sauvegarde
            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A state other than None from CommonTasks takes the save path. Only a True
                ' state closes the files in the Jalralor folders, but application parameters
                ' are restored in either case before returning. RestoreParamPresentation and
                ' CloseWorkingFile are not reached on this path.
                If ret.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)

                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(savedUserParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If


                End If

                'reinjecter la valeur displayed Alert avec valeur de sauvegarde

                My.Component.TestComplete.RestoreParamApplication(savedUserParameters)


                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ret

            End If

            'reinjecter les valeurs dans ppt

            My.Component.TestComplete.RestoreParamPresentation(savedUserParameters)

            ' fermer le fichier 

            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            'on ferme les deux fichiers en trop 

            ret = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ret

            End If

            'reinjecter la valeur displayed Alert avec valeur de sauvegarde

            My.Component.TestComplete.RestoreParamApplication(savedUserParameters)

            'Tache finale ---> tests du nb de process INTERNAL . fermeture du dstr --> Reaffectation Alert et Restore Windows Size et Fermeture des applis de JALRALOR

            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ret

            End If

            'Si PreTestComplete à échoué mais pas PowerPoint

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ret = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)

            If ret.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return ret

            End If


        Catch exExpected As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch exUnexpected As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), exUnexpected)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU2x8516_testcomplete_error)


            Trace.TraceError("Error : " + ex.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ex


        Finally

            ' Cleared on every exit, so a later run starts without the previous presentation
            ' or shape indexes.
            presentation = Nothing
            shapeStateJALRALOR1 = Nothing
            shapeStateJALRALOR2 = Nothing


        End Try

        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
