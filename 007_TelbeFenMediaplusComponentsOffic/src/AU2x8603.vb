' Prepares the same PowerPoint exercise unit and holds the state its later phases share. PreInit
' checks that PowerPoint is installed and that no dialog is open, runs shared setup, then saves
' the application settings into userParameters. Init copies the exercise file into the working
' folder, opens it as presentation, maximizes the window and records the presentation settings.
' InitComplete shows slide 1 in normal view and saves the file. TestComplete restores the settings
' held in userParameters, so PreInit and Init must run before it; errors are wrapped the same way
' with numbers from enuExceptionNumber.
Imports Microsoft.Office.Core
Imports office = Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

Partial Class AU2x8603
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit with the application settings and extended by SaveParamPresentation in
    ''' Init; TestComplete hands it back to the restore calls.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set by Init from openFile and passed to InitComplete's common tasks; it stays Nothing if
    ''' openFile returns Nothing and is cleared in TestComplete's Finally block.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths but reads and writes the same base pioPaths field, cast to the
    ''' PowerPoint Paths type; CType throws InvalidCastException if that field holds an incompatible
    ''' object.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#Region "PreInit"

    ''' <summary>
    ''' Returns early on the first non-Ok state, so settings are saved only after the installation
    ''' and dialog checks both pass.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification que PowerPoint est bien installé
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            'Vérifier qu'aucune fenêtre de dialogue n'est ouverte
            myReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            ' A dialog already open at this point stops the phase before the shared tasks run.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            ' Sauvegarde des tâches communes à plusieurs composants et fermer l'application si elle est ouverte
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Me.Resources, Paths)

            'Lecture des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' Tâches de fin d'initialisation de la classe
            myReadyState = My.Component.PreInit.FinalTasks(Me.Resources)

            ' userParameters is already filled before these final tasks, so it holds the saved
            ' settings even when this check returns a non-Ok state.
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex2 As Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_preinit_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw currentEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region
#Region "Init"

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myFileInfos As FileInfos
        Try

            ' Nothing is copied or opened unless the common init tasks report Ok.
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            'Copier le fichier de travail
            Dim myFolderInfos As New FolderInfos
            myFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' This is the same folder TestComplete passes to CloseAllFilesInJalralorFolders,
            ' so the copied file sits in the folder that gets cleaned up.
            myFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            ' A single source/destination pair is copied; openFile below is given the same
            ' File_DestinationName_1 key, so the presentation opened is the copy in the working
            ' folder.
            myFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myFolderInfos.FileInfosList.Add(myFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(myFolderInfos, False)

            'Activer PowerPoint
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier de travail
            presentation = My.Component.Init.openFile("File_DestinationName_1", Me.Resources, Me.Paths)

            ' Only the maximize step depends on the file having opened; SaveParamPresentation and
            ' the final tasks still run when presentation is Nothing.
            If presentation IsNot Nothing Then
                'Agrandir la fenêtre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'Enregistrer les paramètres utilisateurs pour la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Taches de fin d'initialisation de la classe
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex2 As Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_init_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw currentEx
        Finally
            ' Clears the file entry on every exit from Init, including the early return.
            myFileInfos = Nothing
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' The active slide is set to slide 1 in normal view before the ribbon FileSave command runs,
    ''' so the save happens with that view in place; the base InitComplete runs only if the final
    ''' tasks are Ok.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Tâches communes à certains composants
            My.Component.InitComplete.CommonTasks(presentation)

            ' Affichage du slide actif du document
            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            ' Sauvegarde du fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' The final tasks run after the save, and their non-Ok state is returned instead of
            ' the base result.
            Dim myReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If Not (myReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex2 As Exception
            Dim currentEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex2)
            currentEx.ErrorNumber = enuExceptionNumber.AU2x8603_initcomplete_error
            Trace.TraceError("Error : " & currentEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw currentEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

End Class
