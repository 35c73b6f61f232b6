Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports p = Microsoft.Office.Interop.PowerPoint
Imports o = Microsoft.Office.Core


''' <summary>
''' One exercise step run as a state machine. PreInit saves the user's settings. Init copies and
''' opens the working file. InitComplete tags it and saves. PreTest validates it. Test counts Paint
''' picture objects on slide 1. TestComplete restores the settings and closes the files.
''' </summary>
Friend Class AU2x6407
    Inherits AssignedUnitModel

    ''' <summary>
    ''' These error numbers are set on the WindowsApplicationException built when a phase fails with
    ''' any other exception type, one number per phase.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6407_PreInit_Error = 22492833
        AU2x6407_Init_Error = 22492834
        AU2x6407_InitComplete_Error = 22492835
        AU2x6407_PreTest_Error = 22492836
        AU2x6407_Test_Error = 22492837
        AU2x6407_TestComplete_Error = 22492838
        AU2x6407_CloseWorkingFile_Error = 22492839
    End Enum

#Region " Private  "
    ''' <summary>
    ''' Set in PreInit and consumed by Init and TestComplete. If PreInit has not run, it is Nothing.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, read through PreTest and Test, and reset to Nothing when TestComplete ends.
    ''' </summary>
    Private presentation As p.Presentation = Nothing
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            
        End Get
    End Property

    ''' <summary>
    ''' Both the getter and the setter go through pioPaths, so Me.Paths and the direct pioPaths
    ''' reads in Init see the same object.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region " State Machine "
    '*************************************************************************************
    ' PreInit
    '*************************************************************************************
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim oReadyState As ReadyState

            'Vérification de la présence de l'application MS PowerPoint
            oReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Vérification que aucune boite de dialogue is active
            oReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Appele du Preinit generic
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            'Sauvegarde des parametres utilsateur de l'application
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Taches de fins
            oReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown unchanged to
            ' keep its own ErrorNumber. Any other exception is wrapped and gets this phase's
            ' number from enuExceptionNumber.
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWindowsApplicationException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check returned Ready. Each early return
        ' skips it.
        Return MyBase.PreInit()

    End Function


    '*************************************************************************************
    ' Init
    '*************************************************************************************
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Vérification de commence task 
            Dim oReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return oReadyState
            End If

            ' Copy du working file dans le working folder
            Dim oFolderInfos As New FolderInfos

            'Copy du working file dans le working folder
            oFolderInfos.SourceFolder = Me.pioPaths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            Dim oFileInfos As FileInfos
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Open, which reads the destination file named by
            ' File_DestinationName_1. PreTest looks up the same name.
            FileCopy(oFolderInfos)

            'Activation de l' appli
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture des applications et  On recupere une presentation
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), False, False)

            ' The window is maximized only when Open returned a presentation.
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = p.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde paramètre du presentation
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Taches de fin
            My.Component.Init.FinalTasks(Me.Resources, Me.pioPaths, Me.userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWindowsApplicationException
        Finally
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function


    '*************************************************************************************
    ' InitComplete
    '*************************************************************************************
    Public Overrides Function InitComplete() As ReadyState
        Dim oTag As New Tag
        Dim oCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Placature des rectangle
            My.Component.InitComplete.CommonTasks(Me.presentation)

            ' The shapes are tagged before the design and layout tags are placed. All of these
            ' must exist before the save below.
            My.Component.InitComplete.TagShapes(Me.presentation, 1, False)

            'pose des 2 tags  correcte tag + categorie tag
            oTag.TagDesignSM(Me.presentation, 0)
            ' This reads Slides(1), so the copied exercise file must have at least one slide.
            oTag.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(Me.presentation.Slides(1).CustomLayout.Name, Me.presentation, 1))

            ' Sauvegarde
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Taches de fin
            Dim oReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWindowsApplicationException
        Finally
            ' The helpers are released on every exit path, including failures.
            oTag = Nothing
            oCommon = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    '*************************************************************************************
    ' PreTest
    '*************************************************************************************
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Taches common de la methode PreTest()
            Dim oReadyState As ReadyState

            'Verification debut de preTest
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate(False)

            'Recuperation de la presentation a tester
            oReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verif que la presentation est active (avec le focus en 1ere position).
            oReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verif que la presentation a des tags
            oReadyState = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verif que les slides ont bien un layout correct
            oReadyState = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verif que la premiere slide contient bien une et uniquement une forme dans le masque //
            oReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 1, 0, 0)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verification fin pretest
            oReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWindowsApplicationException
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    '*************************************************************************************
    ' Test
    '*************************************************************************************
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is assigned before the Try, so the ByRef argument always holds a new Result, even
        ' when the test throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            'Reflexion: La forme est un objet. Deux opérations sont possibles: insérer et/ou copier.
            'On collera en plus ou en moins d'objet que nécéssaire.
            'Réponse: Serait de vérifier que le nombre d'objets collés est correct.
            'Il n'y a pas ici de solutions évidentes, donc la validation est ignorée.

            'Reflexion: On pourrait vérifier que toutes les propriétés possibles à l'objet sont correctes. Il y en a beaucoup.
            'On pourrait au contraire vérifier uniquement qu'on aurait replacé l'objet à son emplacement.
            'Cela est difficile puisque la famille d'aperçu est bruité, et quelle que soit la méthode d'aperçu utilisée.
            'Réponse: Cette validation ne semble pas intéressante pour cet Exercice.

            'Reflexion: L'objet pourrait avoir été modifié dans sa source et dans sa destination, en réalité on ne sait que peu de choses sur la nature de l'objet
            'et on ne sait pas s'il peut être modifié de cette façon. Des outils existe pour masquer ces opérations qui sont courantes.
            'Réponse: Cette validation serait difficile. Elle ne nous semble pas pertinente ici.

            'Sélection et recopie de l'objet
            'Copie Coupe Colle //
            Dim iShapeId = 0
            For sT As Integer = 1 To presentation.Slides(1).Shapes.Count
                ' AndAlso keeps OLEFormat from being read unless the shape is already known to be
                ' an embedded OLE object. ToLower makes the ProgID match case-insensitive. Shapes
                ' is 1-based, so the loop covers every shape on slide 1.
                If presentation.Slides(1).Shapes(sT).Type = o.MsoShapeType.msoEmbeddedOLEObject AndAlso presentation.Slides(1).Shapes(sT).OLEFormat.ProgID.ToLower = "paint.picture" Then
                    iShapeId = iShapeId + 1
                End If
            Next
            ' The score depends only on the count: 0 matches gives response A, 2 or more gives
            ' response B, and exactly 1 scores 100. A wrong answer still returns Ready, because
            ' the ReadyState reports that the step ran and result carries the verdict.
            If iShapeId = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If iShapeId > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_Test_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWindowsApplicationException
        End Try

        ' This trace line is reached only after a score of 100. The zero and multiple cases return
        ' earlier with their own trace tag.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    '*************************************************************************************
    ' TestComplete
    '*************************************************************************************
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim oReadyState As ReadyState

            'Taches de debut de TestComplete 
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' On a non-Ready start, an Information state leaves the files open and only restores
            ' application settings. Any other state closes every file in the working and template
            ' folders first. If that close fails, the settings are restored and its state is
            ' returned.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Fermeture de la presenttaion en cas d'erreur
                If oReadyState.ReadyState <> ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    Dim oReturnCloseFichier As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReturnCloseFichier.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturnCloseFichier
                    End If
                End If
                'Restaure les parametres utilisateurs de PowerPoint
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If


            'On restaure les parametres de presentation
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Fermeture du fichier de presentation
            My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            'Fermeture des fichier suplementaires 
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On restaure les parametres Application de PowerPoint
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Fermeture des fichier Presentations du WorkingFolder et TemplateFolder
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On quitte /l'appli si l'appli ne contient plus de préssentation active masqué
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Taches de fin de TestComplete 
            oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWindowsApplicationException As WindowsApplicationException
            oWindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWindowsApplicationException.ErrorNumber = Me.enuExceptionNumber.AU2x6407_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWindowsApplicationException
        Finally
            ' This runs on every exit, including early returns and exceptions, so no reference to
            ' the presentation outlives this phase.
            Me.presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

End Class
