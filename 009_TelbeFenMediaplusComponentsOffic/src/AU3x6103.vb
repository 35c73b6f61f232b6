' Drives one Word-based unit through the plugin lifecycle: PreInit checks the application and
' captures the user's parameters, Init copies a source file into the working folder, then opens,
' activates and prepares it in Word, and TestComplete restores settings and closes documents
' before the final tasks. The userParameters field links the phases, so PreInit must run before
' Init and TestComplete. Each phase reports through a ReadyState, returns the first non-Ok result
' it meets, and calls the base implementation only when every step succeeded. Other exceptions are
' wrapped in a WindowsApplicationException carrying an error number from enuExceptionNumber.
Imports AssignedUnitModelObject = TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.AssignedUnitModel
Imports JalralorApp = TelbeFen.Mediaplus.Components.Office.V2013.Word
Imports JalralorCom = TelbeFen.Mediaplus.Components.Office.V2013.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.Windows.Forms

Friend Class AU3x6103
    Inherits AssignedUnitModelObject
#Region " Déclaration des variables "
    ''' <summary>
    ''' Filled by PreInit; Init passes this object to SaveParamDocument, and TestComplete passes it
    ''' to both restore steps. It stays Nothing if PreInit returned early on a non-Ok validation.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    'Application et documents
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region " Déclaration des propriétés "

    Private documentManager As New Tools.DocumentManager()

    ' La prop Guid est obligatoire 
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code in this class reads and writes
    ''' pioPaths through this property, including the source and working paths used by Init and
    ''' TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As JalralorCom.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As JalralorCom.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " phases du bocal "

    ''' <summary>
    ''' réalise les traitements nécessaires à la création et à l'initialisation 
    ''' de variables propres à la classe.
    ''' </summary>
    ''' <returns>retourne l'état du Ready</returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Each DebutTrace is matched by a FinTrace on every exit path, including early returns and
        ' both rethrow branches, so traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' When validation is not Ok, its ReadyState is returned as is, and the common tasks
            ' and parameter capture are skipped.
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If (ret.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw without an argument rethrows the original exception with its stack and error
            ' number, so an error raised by the called components is not wrapped a second time.
            Throw
        Catch ex As System.Exception
            Dim PreInitException As TelbeFen.Common.Exceptions.WindowsApplicationException = new _
            	TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            ' The error number comes from the private enum, here 22371813, so callers can tell
            ' which phase of this class failed.
            PreInitException.ErrorNumber = CInt(enuExceptionNumber.AU3x6103_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", PreInitException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw PreInitException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation was Ok and no exception occurred; the base result becomes
        ' the phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' réalise les traitements nécessaires à la création et à l'initialisation 
    ''' de variables propres à la classe.
    ''' </summary>
    ''' <returns>retourne l'état du Ready</returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear them on both success and
        ' failure.
        Dim fisFileToCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim fosCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing

        Try
            'copie du fichier à traiter dans le répertoire working
            fosCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            fosCopy.SourceFolder = Paths.SourceFilePath
            fosCopy.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The source and destination names come from the resource keys; the same destination
            ' name is used again to build the path that is opened, so Word opens the copy, not the
            ' original.
            fisFileToCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fosCopy.FileInfosList.Add(fisFileToCopy)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fosCopy)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activation makes the copied file Word's active document before the initialisation
            ' steps run.
            document.Activate()

            'réalisation des traitements d'initialisation
            My.Component.Init.ManageInitialView(Paths)

            My.Component.Init.SaveParamDocument(userParameters)

            'tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim InitException As TelbeFen.Common.Exceptions.WindowsApplicationException = new _
            	TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            InitException.ErrorNumber = CInt(enuExceptionNumber.AU3x6103_Init_Error)
            Trace.TraceError(String.Concat("Error : ", InitException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw InitException
        Finally
            ' The copy descriptors are only needed for FileCopy, so they are released whatever the
            ' outcome.
            fosCopy = Nothing
            fisFileToCopy = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: document parameters are restored while the working file is
    ''' still open, then that file and any other Word files are closed, then the user's parameters
    ''' are restored, and last the folders are emptied of open documents. A non-Ok result at any
    ''' checked step returns at once and skips everything after it.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim ret As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            'tâches communes
            ret = My.Component.TestComplete.CommonTasks(Resources, False)
            ' A None also closes the files in the working and source folders; a failed close is
            ' returned in its place. Either way the method returns here, so no settings are
            ' restored and MyBase.TestComplete is not called.
            If (ret.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If ret.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeRet As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If closeRet.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeRet
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'restauration des paramètres du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'fermeture du working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'fermeture des autres fichiers word encore ouverts
            ret = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here leaves the user's parameters unrestored and the folder cleanup and
            ' final tasks not run.
            If (ret.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermeture de tous les documents des répertoires jalralor 
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' Closes any document still open from the working or source folder; this is the same
            ' call used on the None branch above.
            If (ret.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Tâches de fin
            ret = My.Component.TestComplete.FinalTasks(Resources)
            If (ret.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

        Catch e As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim TestCompleteException As TelbeFen.Common.Exceptions.WindowsApplicationException = new _
            	TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            TestCompleteException.ErrorNumber = CInt(enuExceptionNumber.AU3x6103_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", TestCompleteException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw TestCompleteException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every step returned Ok.
        Return MyBase.TestComplete()
    End Function


#End Region

#Region "Méthodes privées"
    ''' <summary>
    ''' Compares the bookmark's End character position with the expected one. For example, End 120
    ''' against 118 returns ShowDialogAndStartAgain carrying a warning box, while 118 against 118
    ''' returns Ok. VB names are case-insensitive, so the resources parameter hides the class's
    ''' Resources member inside this method.
    ''' </summary>
    Private Function BookmarkEndPosition(ByVal resources As V1.ResourceManager, ByVal bookmark As Microsoft.Office.Interop.Word.Bookmark, ByVal positionBookmark As Integer) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Created before the check but only filled in and returned when the positions differ; on a
        ' match the Ok ReadyState carries no message box.
        Dim MsgBox As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent  'initialisation objet boite de message
        TraceHelp.DebutTrace(Me.GetType.ToString, "BookmarkEndPosition")

        Try
            ' Only an exact match passes; an end before or after the expected position both
            ' trigger the warning.
            If (bookmark.End <> positionBookmark) Then
                'Signalement boite de message au cas ou le signet est mal positionné
                With MsgBox
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition", "ShowDialogAndStartAgain")
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox))
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition", "Ok")
            Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
        Catch e As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition")
            Throw
        Catch ex As System.Exception
            Dim BookmarkEndPositionException As TelbeFen.Common.Exceptions.WindowsApplicationException = new _
                TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkEndPosition de la classe : " & Me.GetType.ToString, ex)
            BookmarkEndPositionException.ErrorNumber = CInt(enuExceptionNumber.AU3x6103_BookmarkEndPosition_Error)
            Trace.TraceError("Error : " & BookmarkEndPositionException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "BookmarkEndPosition")
            Throw BookmarkEndPositionException
        End Try
    End Function
#End Region

#Region " Déclaration des exceptions levées par cette classe "

    ''' <summary>
    ''' Values without an initialiser continue from the previous one: Init is 22371814, InitComplete
    ''' 22371815, PreTest 22371816, Test 22371817 and TestComplete 22371818, while
    ''' BookmarkEndPosition is set apart at 22372523.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6103_PreInit_Error = 22371813
        AU3x6103_Init_Error
        AU3x6103_InitComplete_Error
        AU3x6103_PreTest_Error
        AU3x6103_Test_Error
        AU3x6103_TestComplete_Error
        AU3x6103_BookmarkEndPosition_Error = 22372523
    End Enum

#End Region

End Class
