' Gets the unit's working PowerPoint presentation ready and then prepares it for the exercise.
' Init copies one source file into the working folder and opens the copy in the shared PowerPoint
' application, keeping it in the myPresentation field. It then maximises the window and passes
' userParameters, which PreInit must already have filled, to SaveParamPresentation. InitComplete
' works on that same presentation: it activates slide 3 in normal view, tags the shapes of slide 3
' and saves the file. Both methods stop at the first non-Ok ReadyState and wrap unexpected
' exceptions with a method-specific error number.
Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My
Imports System

Partial Friend Class AU2x6414
    Inherits AssignedUnitModel

#Region "Properties"

    'Présentation active à Cliquer
    Private myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Common tasks run first, and the copy has to come before Open, because the path Open uses is
    ''' built from the same File_DestinationName_1 that names the copied file.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        'Déclaration de la variable de type FileInfos
        Dim myFiles As Base.Component.FileInfos
        Dim myFoldersInfos As Base.Component.FolderInfos

        Try

            ' Initialisation.CommonTasks contient les taches d'initialisation de base
            Dim myReadyState As ReadyState = My.Component.Init.CommonTasks(Me.Resources, Paths)
            ' A non-Ok state ends Init here, before any file is copied or opened, and is handed
            ' back to the caller unchanged.
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return myReadyState
            End If


            ' One FolderInfos describes a single copy: from Paths.SourceFilePath into the folder
            ' Paths(Me.Resources), with the file renamed from File_SourceName_1 to
            ' File_DestinationName_1.
            myFoldersInfos = New Base.Component.FolderInfos()
            'Définir le Directory
            myFoldersInfos.SourceFolder = Paths.SourceFilePath
            myFoldersInfos.DestinationFolder = Paths(Me.Resources)
            'Valorisation des infos du FileInfos
            myFiles = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajout à la ListArchiveList
            myFoldersInfos.FileInfosList.Add(myFiles)
            'Copie des fichiers dans le répertoire de travail 
            Base.Component.FileSystem.FileCopy(myFoldersInfos, False)

            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier de travail
            myPresentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' When Open gives back Nothing, the window is left as it is and Init carries on to the
            ' parameter saving and final tasks.
            If Not (myPresentation Is Nothing) Then
                'Mettre PowerPoint en plein écran
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarder les propriétés principales de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Initialisation.FinalTasks contient les taches de fin d'initialisation de base
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)


        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException is only traced out and rethrown with its original
            ' stack.
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As Exception

            ' Any other exception becomes a WindowsApplicationException carrying the class name,
            ' the original as inner exception and AU2x6414_Init_Error.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_Init_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            'Génère une nouvelle exception
            Throw myException

        Finally

            ' The Finally block runs on the early return as well as on success and on throws.
            myFoldersInfos = Nothing
            myFiles = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only when every step passed; the base class supplies the final ReadyState.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Depends on Init having set myPresentation, which is handed to the common tasks; PreTest and
    ''' Test later look on this same slide 3 for the shape tagged JALRALOR2.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' InitComplete.CommonTasks contient les taches d'initialisation de base de l'InitComplete
            My.Component.InitComplete.CommonTasks(myPresentation)
            ' Slide 3 is the slide the exercise works on; the same index is passed to TagShapes on
            ' the next line, so both must change together.
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 3, False)
            'sauvegarde présentation
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' FinalTasks runs only after the file has been saved; its non-Ok state is returned in
            ' place of the base result.
            Dim myReadyState As ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If myReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_InitComplete_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            'Génère une nouvelle exception
            Throw myException

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#End Region

End Class
