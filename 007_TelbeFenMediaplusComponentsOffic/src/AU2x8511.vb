Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

Class AU2x8511
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Objet Présentation 
    ''' </summary>
    ''' <remarks></remarks>
    ' Objet Presentation contenant le fichier à analyser
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    ''' <summary>
    ''' Objet utilisateur permettant de gérer la sauvegarde et restauration
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As UserParameters

    ''' <summary>
    ''' One number per phase, so a logged error number identifies the phase that failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8511_preinit_error = 74531989
        AU2x8511_init_error = 74531990
        AU2x8511_initcomplete_error = 74531991
        AU2x8511_pretest_error = 74531992
        AU2x8511_test_error = 74531993
        AU2x8511_testcomplete_error = 74531994
    End Enum
#End Region

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Accesseur en lecture et écriture sur les chemins d’accès aux dossiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' Cast of the inherited pioPaths; it fails if the base holds a different Paths
            ' type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region " Phase préinit "

    ''' <summary>
    ''' Tâches de préinitialisation de la classe
    ''' </summary>
    ''' <returns>Retourne le statut de la tâche</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(PreInit))
        Try
            ' Vérifie que l’application PowerPoint est installée ou non
            Dim oReadyState As ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Every return path ends the trace first, so each DebutTrace is matched by a
                ' FinTrace.
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return oReadyState
            End If

            ' Vérifie si une boite de dialogue n’est pas déjà ouverte
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return oReadyState
            End If

            ' Tâches communes
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            ' Sauve le paramétrage de PowerPoint
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' userParameters is set only once the install and dialog checks have passed; an
            ' early return above leaves it Nothing for Init and TestComplete.
            oReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            ' Rethrown unchanged so an exception that already carries its own number is not
            ' wrapped a second time; every other exception is wrapped with this phase's
            ' number.
            Throw
        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_preinit_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))
            Throw bex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreInit))

        ' The base PreInit runs only when every check passed; any early return skips it. The
        ' other phases follow the same pattern.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Phase init "

    ''' <summary>
    ''' Tâches d'initialisation de la classe
    ''' </summary>
    ''' <returns>Retourne le statut de la tâche</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        ' Declared outside the Try so the Finally block can reach it.
        Dim files As FileInfos

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(Init))
        Try
            ' Tâches communes
            Dim oReadyState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
                Return oReadyState
            End If

            ' The first file is the working file opened below and tested; the second is the
            ' copy source that gets tagged.
            Dim folderInfos As New FolderInfos With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(Me.Resources)
            }

            files = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                  Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(files)

            files = New FileInfos(Me.Resources.GetStringValue("File_SourceName_2"),
                                  Me.Resources.GetStringValue("File_DestinationName_2"))
            folderInfos.FileInfosList.Add(files)

            ' Both exercise files are copied before anything is opened, so the opens below
            ' read the copied files.
            FileSystem.FileCopy(folderInfos, False)

            ' PowerPoint interpère les tags modifiés uniquement si l'application est en avant plan
            My.Component.ApplicationManager.Application.Activate()

            ' Ouvre le fichier à analyser
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            My.Component.ApplicationManager.Activate(True)

            ' Ouverture de la présentation et ajout et de tags à celle-ci
            Dim prPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_2")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            ' Ajoute un tag à la diapositive 1 de la présentation qui est masquée
            System.Threading.Thread.Sleep(500)
            ' Slides 1 and 2 must exist in the second file; with fewer slides this raises an
            ' error that becomes AU2x8511_init_error. These tag values are the ones Test later
            ' looks for on slides 3 and 4.
            prPresentation.Slides(1).Tags.Add("Identite", Me.Resources.GetStringValue("Var_TagSlide1File2"))
            prPresentation.Slides(2).Tags.Add("Identite", Me.Resources.GetStringValue("Var_TagSlide2File2"))
            ' Saved before Close, since Close does not save; the tags must be in the file on
            ' disk for copied slides to carry them.
            prPresentation.Save()

            ' Laisse le temps de sauvegarder car PowerPoint semble ne pas attendre que la sauvegarde soit terminée
            System.Threading.Thread.Sleep(500)

            ' Ferme le présentation
            prPresentation.Close()

            ' Redonne le focus à certaines actions de l'Assigned Units
            My.Component.ApplicationManager.Activate(True)

            ' Agrandit la fenêtre de PowerPoint
            If Me.presentation IsNot Nothing Then
                ' ActiveWindow is only touched when the working file was opened; a Nothing
                ' presentation skips the maximize step.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            ' Tâches communes
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            ' Effectue les tâches finales
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw

        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_init_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))
            Throw bex

        Finally
            files = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Init))

        Return MyBase.Init()

    End Function

#End Region

#Region " Phase InitComplete "

    ''' <summary>
    ''' Tâches finales obligatoires d'initialisation de la classe
    ''' </summary>
    ''' <returns>Retourne le statut de la tâche</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState


        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(InitComplete))

        Try

            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' Opens slide 1 in slide sorter view. ExecuteMso toggles the reuse-slides pane, so
            ' below it is run only when GetPressedMso reports the pane open; an unconditional
            ' call would open a closed pane.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewSlideSorter, 1, False)

            ' Ferme le volet de réutilisation des diapositives
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("SlidesReuseSlides") Then My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("SlidesReuseSlides")

            ' Sauvegarde la présenation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim oReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw

        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_initcomplete_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))
            Throw bex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(InitComplete))

        Return MyBase.InitComplete()

    End Function

#End Region

#Region " Phase PreTest "

    ''' <summary>
    ''' Tâches de préparation avant l’exécution du test
    ''' </summary>
    ''' <returns>Retourne le statut de la tâche</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(PreTest))

        Try

            Dim oReadyState As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return oReadyState
            End If

            ' Placer le focus sur la fenetre du jeu (pas sur le browser)
            My.Component.ApplicationManager.Activate(False)

            ' The working file is located again by File_DestinationName_1, the same name used
            ' to open it in Init.
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return oReadyState
            End If

            ' Vérifie la présence des tags
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw

        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_pretest_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))
            Throw bex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(PreTest))

        Return MyBase.PreTest()

    End Function

#End Region

#Region " Phase Test "

    ''' <summary>
    ''' Test des actions de l’élève
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Déclaration
        Dim oTag As Tag = New Tag
        Dim strResource As String = String.Empty

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(Test))

        ' The Result is replaced before the Try, so the caller holds a new Result even when an
        ' exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' The slide count is checked first because every later check indexes slides 1 to 7
        ' directly; with fewer slides those lookups would fail and surface as a test error
        ' instead of a scored answer.
        Try

            'Est ce que le document contient les bons nombres d'éléments
            If Me.presentation.Slides.Count <> 7 Then
                result.Score = 0
                ' "#1" in the message is replaced by the actual slide count, so a deck of 6
                ' slides yields "6" in the text.
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", Me.presentation.Slides.Count.ToString)

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_SRF")
                ' A wrong answer still returns Init_Ok: the failure is carried by Score 0 and
                ' the message, not by the phase state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si la première slide de File_2 est préservée
            If Not oTag.CheckTag(Me.presentation.Slides(3), Me.Resources.GetStringValue("Var_TagSlide1File2")) Then
                ' Slide 3 must carry the tag written into slide 1 of the second file during
                ' Init, so this check relies on that tag travelling with the copied slide.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si la seconde slide de File_2 est préservée
            If Not oTag.CheckTag(Me.presentation.Slides(4), Me.Resources.GetStringValue("Var_TagSlide2File2")) Then
                ' Same check for slide 4 against slide 2 of the second file. Slides 3 and 4
                ' are tested before the source-window loop, so a misplaced copy reports B or C
                ' even when the source is still open.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Teste si la source de copie a été préservée
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' Only presentations with at least one window are inspected, so a presentation
                ' held open without a window is not counted as the source left open.
                If My.Component.ApplicationManager.Application.Presentations(i).Windows.Count <> 0 Then

                    strResource = Me.Resources.GetStringValue("File_DestinationName_2")

                    ' StartsWith also matches a presentation whose name only begins with the
                    ' expected file name, so any such open window fails the answer with
                    ' Html_Response_D.
                    If My.Component.ApplicationManager.Application.Presentations(i).Name = strResource Or
                    My.Component.ApplicationManager.Application.Presentations(i).Name.StartsWith(strResource) Then

                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")

                        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_D")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                End If
            Next

            'Est-ce que la source de destination a été copiée dans le bonne sequence
            If Not oTag.CheckTag(Me.presentation.Slides(1), Me.Resources.GetStringValue("Var_TagSlide1File1")) Or
            Not oTag.CheckTag(Me.presentation.Slides(2), Me.Resources.GetStringValue("Var_TagSlide2File1")) Or
            Not oTag.CheckTag(Me.presentation.Slides(5), Me.Resources.GetStringValue("Var_TagSlide3File1")) Or
            Not oTag.CheckTag(Me.presentation.Slides(6), Me.Resources.GetStringValue("Var_TagSlide4File1")) Or
            Not oTag.CheckTag(Me.presentation.Slides(7), Me.Resources.GetStringValue("Var_TagSlide5File1")) Then
                ' The Or operator does not short-circuit, so all five tags are always read;
                ' this relies on the count check above having guaranteed seven slides. The
                ' expected layout is the five slides of the first file at positions 1, 2, 5, 6
                ' and 7, with the two copied slides at 3 and 4.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Bravo !
            result.Score = 100
            ' Reached only when the count, both copied slides, the closed source and the five
            ' original slides all check out.
            result.Message = Me.Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw

        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_test_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test))
            Throw bex

        Finally
            oTag = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(Test), "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Phase TestComplete "

    ''' <summary>
    ''' Tâches complémentaires pour fermer les Components
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, NameOf(TestComplete))
        Try

            Dim oReadyState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When the application itself is reported down, only the files in the folders
                ' are closed and the application settings restored; presentation settings and
                ' the working file are skipped on this path.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    ' A failure here restores the application settings before its state is
                    ' returned.
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                        Return oCloseReadyState
                    End If
                End If

                ' Restaure le paramétrage de Powerpoint
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return oReadyState
            End If

            ' Restaure le paramétrage de la présentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            ' Fermer les fichiers ouverts
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return oReadyState
            End If

            ' Restaure le paramétrage de Powerpoint
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' Ferme tous les fichiers
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return oReadyState
            End If

            'Close another powerpoint applcation when it is in hidden mode
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
                Return oReadyState
            End If

        Catch exp As WindowsApplicationException
            ' Affichage dans les traces et envoi vers le manager
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw

        Catch ex As Exception
            ' Conversion des exceptions système en exception applicative
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            bex.ErrorNumber = enuExceptionNumber.AU2x8511_testcomplete_error

            ' Affichage dans les traces et envoi vers le manager
            System.Diagnostics.Trace.TraceError("Error : " & bex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
            Throw bex

        Finally
            ' Cleared on every exit, including early returns, so a later run must obtain the
            ' presentation again through Init or PreTest.
            Me.presentation = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, NameOf(TestComplete))
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
