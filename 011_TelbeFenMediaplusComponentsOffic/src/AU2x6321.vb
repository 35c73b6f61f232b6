#Region "Imports"
Imports Microsoft.VisualBasic
Imports System
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports O = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports P = Microsoft.Office.Interop.PowerPoint
Imports MSO = Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Web
Imports System.Diagnostics
#End Region

Friend Class AU2x6321
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' Each phase uses its own consecutive number, so a logged error shows which step failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6321_PreInit_Error = 22492788
        AU2x6321_Init_Error = 22492789
        AU2x6321_InitComplete_Error = 22492790
        AU2x6321_PreTest_Error = 22492791
        AU2x6321_Test_Error = 22492792
        AU2x6321_TestComplete_Error = 22492793
    End Enum
#End Region

#Region "Declarations"
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.UserParameters
    Private returnPicture As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag.ShapeState
    Private tag As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tag()
    Private presentation As P.Presentation = Nothing 'nécessaire pour lancer new
#End Region

#Region "Voyant de connexion"
    Public Overrides ReadOnly Property Guid() As Global.System.Guid
        Get
            Return New Global.System.Guid()
        End Get
    End Property

    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            ' CType fails with an InvalidCastException if the base holds a paths object of another
            ' type.
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Tags"
    ''' <summary>
    ''' Etape optionnelle de “pré-initialisation” du projet. Elle est fonction de la manière dont les 
    ''' projets ont été conçus.
    ''' </summary>
    ''' <returns>Retourne l'état de préparation de la pré-initialisation du projet.</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            'Tester si l'application est installée
            result = My.Component.PreInit.isApplicationInstalled(Resources)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Each early return calls FinTrace itself so every DebutTrace has a matching end,
                ' whichever branch exits.
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Tester si la boite de dialogue est fermée
            result = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'Executer les tâches communes
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarder paramètres
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Executer les tâches finales
            result = My.Component.PreInit.FinalTasks(Resources)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged, so the error number set by
            ' the failing step is kept.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's number from enuExceptionNumber,
            ' logged, then thrown. The original stays as the inner exception.
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_PreInit_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw nex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check returned Ok and nothing threw.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Déclenche l'étape d'initialisation du projet durant laquelle des objets communs sont initialisés, 
    ''' tels que les chemins d’accès à l’application ou au dossier de travail. Cette étape permet de 
    ''' préparer l’espace de travail du candidat.
    ''' </summary>
    ''' <returns>Retourne l'état de préparation de l'initialisation du projet.</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As FileInfos
        Dim folderInfos As FolderInfos

        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            'Executer les tâches communes
            result = My.Component.Init.CommonTasks(Resources, Paths)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            folderInfos = New FolderInfos

            folderInfos.SourceFolder = Paths.SourceFilePath
            ' The default property of Paths, given Resources, is the working folder that receives
            ' the copy.
            folderInfos.DestinationFolder = Paths(Resources)

            'Source / destination
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                      Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            'Copier fichiers source vers répertoire de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Focus
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture fichier de travail
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), MSO.MsoTriState.msoFalse, MSO.MsoTriState.msoFalse, MSO.MsoTriState.msoTrue)

            ' ActiveWindow is touched only when Open returned a presentation.
            If Not presentation Is Nothing Then
                'Maximisation fenêtre de présentation
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = P.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder paramètres
            My.Component.Init.SaveParamPresentation(userParameters)

            'Executer les tâches finales
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_Init_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw nex
        Finally
            folderInfos = Nothing
            fileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Etape optionnelle de “finition” de l’initialisation. Elle peut être utilisée pour signifier le 
    ''' déroulement en cours du scénario.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Executer les tâches communes
            My.Component.InitComplete.CommonTasks(presentation)

            'Focaliser sur forme groupée et taguer les formes
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 4, False)

            'Vue diaporama et premiere diapositive active
            My.Component.InitComplete.ActiveSlide(P.PpViewType.ppViewNormal, 4, True)
            ' The ribbon's Save command writes the working file after tagging, so the tags are on
            ' disk before the learner starts.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_InitComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw nex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Cette méthode est appelée par la classe Jalralor.ApplicationBuilder juste avant l’exécution de la 
    ''' méthode <see cref="Test"/>. Elle permet d’effectuer de façon automatique (optionnel) des 
    ''' prérequis au bon déroulement de l’exécution de la méthode <see cref="Test"/>. Un objet 
    ''' <see cref="Client.Plugin.Base.AssignedUnit.ReadyState"/> valorisé à l’identique de la valeur de retour sera renvoyé à la 
    ''' classe Jalralor.ApplicationBuilder.
    ''' </summary>
    ''' <returns>Retourne l'état de préparation du prétest du projet.</returns>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            'Exécuter les tâches communes
            result = My.Component.PreTest.CommonTasks(Resources)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Focus
            My.Component.ApplicationManager.Activate(False)

            'Acquisition de la présentation
            result = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Présentation active
            result = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Forme Tag
            result = My.Component.PreTest.TagOk(Resources, presentation)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Slide
            result = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Forme picture existante?
            returnPicture = tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 4, Resources.GetStringValue("Var_TagPicture"), True)

            'Etre sûr que la forme n'a pas été supprimée
            result = My.Component.PreTest.IsFormDeleted(Resources, presentation, 1, returnPicture, CType(0, MSO.MsoAutoShapeType))
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Etre sûr que la forme est groupée
            result = My.Component.PreTest.IsFormGrouped(Resources, presentation, 1, returnPicture)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Tâches finales
            result = My.Component.PreTest.FinalTasks(Resources)
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_PreTest_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw nex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Cette méthode est exécutée en boucle durant toute la phase d’étalonnage par la classe 
    ''' Jalralor.ApplicationBuilder. Elle doit contenir toutes les instructions permettant de vérifier, de 
    ''' façon automatique, le bon déroulement d’une ou plusieurs procédure(s) ou étape(s) du scénario 
    ''' ou du projet.
    ''' </summary>
    ''' <param name="result">Message de résultat positif ou négatif.</param>
    ''' <returns>Retourne l'état de préparation du test du projet.</returns>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is assigned before the Try, so the caller's variable is replaced even when
        ' the check below throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' Only the top crop is read. A picture cropped on the left, right or bottom alone
            ' still has CropTop = 0 and scores 0. The shape index comes from returnPicture, so
            ' PreTest must have run on this instance first.
            If presentation.Slides.Item(4).Shapes.Item(returnPicture.ShapeIndex).PictureFormat.CropTop = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A wrong answer is still a successful run. The step returns Ok, and the 0 score
                ' carries the outcome.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_Test_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw nex
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Déclenche l'étape de “finition” de test. Elle s’applique surtout aux projets qui ont besoin de 
    ''' fermer tous les documents (toutes les instances) ouverts durant la phase de pré-initialisation 
    ''' ou d’initialisation.
    ''' </summary>
    ''' <returns>Retourne l'état de préparation de la finition du test du projet.</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            result = My.Component.TestComplete.CommonTasks(Resources)

            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Cancel from the common tasks still gets the offer to close files in the
                ' Jalralor folders. Any other non-Ok result skips it.
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'S'il le veut, on lui donne la possibilité de fermer les fichiers
                    Dim ret As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not ret.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ret
                    End If
                End If

                'Récupérer paramètres
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Récupérer paramètres
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Fermeture du working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les présentations qui ne sont pas dans le répertoire du projet actuel.
            result = My.Component.TestComplete.CloseOtherFiles(Resources)

            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Récupérer paramètres
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Fermer les présentations qui ne sont pas dans le répertoire Jalralor et dont le nom existe dans un répertoire du dossier Jalralor
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Fermer l'appli si elle a utilisé une présentation cachée
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tâches finales
            result = My.Component.TestComplete.FinalTasks(Resources, Paths)

            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim nex As WindowsApplicationException
            nex = New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            nex.ErrorNumber = enuExceptionNumber.AU2x6321_TestComplete_Error
            Trace.TraceError("Error : " & nex.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw nex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        tag = Nothing
        returnPicture = Nothing

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region
End Class
