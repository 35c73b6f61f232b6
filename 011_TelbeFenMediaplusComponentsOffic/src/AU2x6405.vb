Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions


Friend Class AU2x6405
    Inherits AssignedUnitModel

#Region "    Enum Exceptions"
    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number. The values run consecutively
    ''' from 22492820 to 22492826.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6405_PreInit_Error = 22492820
        AU2x6405_Init_Error = 22492821
        AU2x6405_InitComplete_Error = 22492822
        AU2x6405_PreTest_Error = 22492823
        AU2x6405_Test_Error = 22492824
        AU2x6405_TestComplete_Error = 22492825
        AU2x6405_CheckGraphStyle_Error = 22492826
    End Enum
#End Region

#Region "Properties"

    ''' <summary>
    ''' This is filled only by SaveParamApplication in PreInit. If PreInit returns early before
    ''' that call, it stays Nothing when Init and TestComplete pass it on.
    ''' </summary>
    Dim userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by Open in Init, checked throughout PreTest, read by Test, and cleared in the
    ''' Finally of TestComplete.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation

    Sub New()

        presentation = Nothing

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member, so code in this class uses the PowerPoint Paths type
    ''' stored in pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Pre-Initialisation"

    ''' <summary>
    ''' Checks that the application is installed and no dialog box is open before anything is
    ''' changed. The common tasks and the saving of settings run only when both checks are
    ''' Ready.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim state As ReadyState

        Try
            'Tache Non exhaustive : Verifier si les applications necessaires a l'exercice sont installees
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.isApplicationInstalled(Resources)
            ' The first non-Ready state ends the phase. Nothing after it runs, so no
            ' application settings are saved.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Tache non exhaustive : Verifier si aucune boite de dialogue n'est ouverte
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Tache non exhaustive : Tache commune a toutes les unites d'apprentissage. 
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths)

            'Tache non exhaustive - Sauvegarde les parametres utilisateur de l'application
            userParameters = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.SaveParamApplication(Resources)

            'Tache non exhaustive - Effectue les dernieres verifications de la phase de pre-initialisation
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch WinAppEx As WindowsApplicationException
            ' A WindowsApplicationException already carries its error number, so it is
            ' rethrown as is. Only other exceptions are wrapped below with this phase's
            ' number.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_PreInit_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only when every check above returned Ready.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Copies the practice file, opens the working copy maximised and records the presentation
    ''' settings. A non-Ready result from the common tasks stops before any file is copied.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fiDescr As FileInfos
        Dim foDescr As FolderInfos

        Try
            'Tache non exhaustive : taches communes à toutes les unites d'apprentissage.
            Dim state As ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If


            'Tache non exhaustive : Réalisez les copies des fichiers necessaires au bon deroulement de l'exercice
            '
            'Source File = fichier ayant servi de modele
            'Destination File = fichier ayant vocation a etre utilise dans cette evaluation précise
            '
            foDescr = New FolderInfos()

            foDescr.SourceFolder = Paths.SourceFilePath
            ' The copy goes into the same folder that TestComplete later closes files in.
            foDescr.DestinationFolder = Paths(Resources)
            fiDescr = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            foDescr.FileInfosList.Add(fiDescr)
            ' The copy must be complete before Open below. Open builds its path from the same
            ' "File_DestinationName_1" key.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foDescr, False)
            '
            'Tache non exhaustive : Ouverture du fichier PPT de Travail et affichage en plein ecran
            '
            ApplicationManager.Application.Activate()
            ' The arguments ask for an editable file that keeps its own name and has a window.
            ' The FileSave in InitComplete then writes back to this working copy, and
            ' ActiveWindow just below refers to the new window.
            presentation = ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The window is maximised only when Open returned a presentation.
            If IsNothing(presentation) = False Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            'Tache non exhaustive : Enregistre les parametres propres a la presentation
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.SaveParamPresentation(userParameters)

            'Tache non exhaustive : Execute les dernieres actions afin de preparer au mieux l'utilisation de l'unite 
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch WinAppEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_Init_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Runs on every path, including the early Return above.
            foDescr = Nothing
            fiDescr = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "Initialisation Complete"

    ''' <summary>
    ''' Switches to normal view on slide 4, tags its shapes and saves, so later phases can
    ''' compare against that saved state.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Tâche non exhaustive : Tache commune a toutes les unites d'apprentissage.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.CommonTasks(presentation)

            'Tâche non exhaustive - Passage en affichage normal et activation de la slide 4
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 4, True)

            'Tâche non exhaustive - Associe aux objets de la slide 4 un tag d'Initialisation Complete
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.TagShapes(ApplicationManager.Application.ActivePresentation, 4, False)

            'Sauvegarde de la tache d'initialisation Complete
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tache non exhaustive - Execute les dernieres actions afin de preparer au mieux l'utilisation de l'unite
            Dim state As ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If


        Catch WinAppEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_InitComplete_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' Each check returns the first non-Ready state it meets. The base result is reached only
    ''' when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Tache Non exhaustive : Verifier que l'application est toujours ouverte
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache Non exhaustive : Place l'application au premier plan
            ApplicationManager.Activate(False)

            'Tâche non exhaustive - Recupere la presentation de travail
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tâche non exhaustive : S'assure que la presentation designee par la variable "presentation" est bien active.
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache non exhaustive : Verifie les tags des objets de la presentation de travail

            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.TagOk(Resources, presentation)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache non exhaustive : Verifie le nombre de slides de la presentation
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache non exhaustive : S'assure que l'utilisateur n'a pas supprime ou ajoute d'objet a la slide 4
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.ObjectDeletedOrAdded(Resources, presentation, 4, "JALRALOR2", True, 1, Resources.GetBaseStringValue("Var_ObjectName1"))

            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache non exhaustive : S'assure que la serie du graphique n'a pas été modifiée
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.SeriesGraph(Resources, presentation, Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Tache non exhaustive : Execute les dernieres actions de la phase de pre-test
            Dim state2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.PreTest.FinalTasks(Resources)
            If state2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state2
            End If


        Catch WinAppEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_PreTest_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' The score is either 100 or 0, and both cases return Ready. Only unexpected failures end
    ''' in an exception.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim shapeTmp As Microsoft.Office.Interop.PowerPoint.Shape
        Dim tagTool As New Tag

        'Signale le debut du test dans le fichier texte
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's Result is replaced before anything can fail, so an exception never
        ' leaves an earlier score in the ByRef argument.
        result = New Result()

        Try


            'On selectionne l'objet <shapeTmp> dans la slide 4 de la presentation <presentation> 
            shapeTmp = tagTool.getShapeByTagName(presentation.Slides(4).Shapes, "JALRALOR2")

            'On teste si le graphique a bien le style attendu
            '
            If Not shapeTmp.Chart.ChartStyle.ToString = "289" Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch WinAppEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_Test_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally
            shapeTmp = Nothing
            tagTool = Nothing
        End Try

        'Tâche Non exhaustive : Signale la Fin du test dans le fichier texte
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region


#Region "Test Complete"

    ''' <summary>
    ''' Restores settings and closes the working file, any other open files and all files in the
    ''' working and template folders. The application quits if only hidden presentations remain.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tache non exhaustive : Verification que l'application est bien ouverte
            Dim state As ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)

            ' Every non-Ready result from CommonTasks ends the phase here. Only NotReady first
            ' closes the files in the working and template folders. Application settings are
            ' restored in every case, but presentation settings are not restored on this path.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then

                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim state2 As ReadyState = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If state2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return state2
                    End If
                End If

                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state ' Retourne a l'appelant la valeur fournie par la methode CommonTasks.
            End If

            ' This runs before CloseWorkingFile, while the working presentation is still open.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Tache non exhaustive : Ferme le fichier de Travail (contenu dans WorkingFolder).
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Tache non exhaustive : Ferme tout autre fichier ouvert par erreur.
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Tache non exhaustive : Restaure les parametres propres au programme

            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Tache non exhaustive : Ferme tous les documents ouverts stockes dans les dossiers de travail et de modeles
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If


            'Tache non exhaustive : Quitte l'application si elle ne contient plus que des presentations masquees
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tache non exhaustive : Dernieres taches avant la conclusion du testcomplete
            state = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component.TestComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch WinAppEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim myException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, e)
            myException.ErrorNumber = enuExceptionNumber.AU2x6405_TestComplete_Error
            Trace.TraceError("Error : " + myException.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        Finally
            ' The field is cleared on every exit, including early returns and exceptions, so
            ' no later phase reaches the closed presentation through it.
            presentation = Nothing
        End Try

        'Tache Non exhaustive : Signale la Fin du TestComplete dans le fichier texte
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
