' Runs a Word-based assigned unit through its lifecycle steps, each wrapped in trace start and end
' calls. PreInit checks the application, empties a folder and saves the user's parameters in a
' field. Init copies the source file to the working folder, opens and activates that copy in Word,
' and applies the saved parameters. PreTest and TestComplete each run a chain of checks that stop
' at the first state that is not Ok and return it. The userParameters and document fields carry
' state between steps, so PreInit must run before Init, and Init before PreTest and TestComplete.
#Region " Imports "

Imports MyComponent = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

#End Region

'''<summary>
''' Unité de travail assignée
'''</summary>
Friend Class AU3x8216 : Inherits TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AssignedUnitModel

#Region " Constantes "

    ''' <summary>
    ''' Error numbers stored in ErrorNumber when an unexpected exception is wrapped in a
    ''' WindowsApplicationException, one per lifecycle step.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8216_PreInit_Error = 74521462
        AU3x8216_Init_Error = 74521463
        AU3x8216_InitComplete_Error = 74521464
        AU3x8216_PreTest_Error = 74521465
        AU3x8216_Test_Error = 74521466
        AU3x8216_TestComplete_Error = 74521467
    End Enum

#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Filled by PreInit through SaveUserParameters, passed to SaveParamDocument in Init, and
    ''' restored in TestComplete, so it stays Nothing until PreInit has run.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init when it opens the working copy, then passed to GetDocument, IsDocumentActive and
    ''' BookmarkExists during PreTest.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


    '''<summary>
    ''' Guid de l'unité de travail assignée
    '''</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Chemin des ressources de l'UT assignée
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' Shadows hides the base member of the same name, so code in this class reads and
            ' writes pioPaths as the Word component's Paths type.
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes Publiques "
#Region " Méthodes Spécifiques "

#Region " Méthodes Non Spécifiques "

#Region " Méthodes Non Spécifiques Redéfinies "

#Region "PreInit"

    ''' <summary>
    ''' Pré-Initialisation
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire à conserver en global (entre le Begin et le End)
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim objState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the application check does not return Ok, the step ends here, before the folder
            ' is emptied or any parameters are saved.
            objState = MyComponent.PreInit.IsValidApplication(Resources)
            If objState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objState
            End If

            'repertoire vide avant le lancement de l'application
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'L'application support doit tourner avant le PreInit
            MyComponent.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' Snapshot of the user's settings, taken before Init changes anything, so that
            ' TestComplete can put them back.
            userParameters = MyComponent.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'Deja prefixe dans le module d'erreur
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' then logged before it is thrown.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                            Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8216_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        Finally

        End Try
        'Commentaire à conserver en global
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the result comes from the base PreInit, not from objState.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire à conserver en global (entre le Begin et le End)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release it on both success and
        ' failure.
        Dim SourceAndDestInfos As Client.Plugin.Base.Component.FileInfos
        Try

            'Copie de la source vers le repertoire de travail de l'UT
            Dim objFolderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' Only one source and destination pair is copied; the destination name taken from
            ' File_DestinationName_1 must match the name used to open the file here and to find it
            ' again in PreTest.
            SourceAndDestInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(SourceAndDestInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' Opens the copy in the working folder, not the source file, so changes made during
            ' the test never touch the source.
            document = MyComponent.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, _
                       Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the document makes it the active one before ManageInitialView and the
            ' parameter calls run.
            document.Activate()

            'Calcul des paramètres spécifiques + Affiche les parametres spécifiques + Affecte les parametres utilisateur
            MyComponent.Init.ManageInitialView(Me.Paths)
            ' Applies the parameters saved in PreInit to the document; the same object is restored
            ' later by RestoreParamDocument in TestComplete.
            MyComponent.Init.SaveParamDocument(userParameters)

            'Mise a jour des informations présentes dans la fenetre de dialogue En cours de l'application
            MyComponent.Init.FinalTasks(Resources, Paths)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'Deja prefixe dans le module d'erreur
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                          Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8216_Init_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exception

        Finally
            ' Runs whether the copy succeeded or threw, after any rethrow has been set up.
            SourceAndDestInfos = Nothing
        End Try
        'Commentaire à conserver en global
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Pré-Test
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire à conserver en global (entre le Begin et le End)
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below returns a ReadyState, and the first one that is not Ok is returned
            ' at once, so the later checks are skipped. For example, if GetDocument fails,
            ' IsDocumentActive, ViewIncorrect and BookmarkExists never run.
            state = MyComponent.PreTest.CommonTasks(Resources, False)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Brings the Word application forward before the document is looked up by its
            ' working-file path.
            MyComponent.ApplicationManager.Activate()

            ' Uses the same working-file name built in Init, so the two calls must keep the same
            ' resource key.
            state = MyComponent.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, _
                       Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            state = MyComponent.PreTest.IsDocumentActive(Resources, document)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = MyComponent.PreTest.ViewIncorrect(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            ' All four bookmark names are passed in one call, and the check's single state is
            ' returned as the result.
            state = MyComponent.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "s02", "t01"})
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Deja prefixe dans le module d'erreur
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                           Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8216_PreTest_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception

        Finally

        End Try
        'Commentaire à conserver en global
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok; the base PreTest then supplies the result.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Post-Test - Corresponds à la capture faite par le responsable projet.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Commentaire à conserver en global (entre le Begin et le End)
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' A None state gets extra cleanup before it is returned. For example, if CommonTasks
            ' gives None and the folder cleanup gives Ok, the caller still gets None. If the
            ' cleanup fails, its own state is returned instead. Any other state that is not Ok is
            ' returned without cleanup.
            objState = MyComponent.TestComplete.CommonTasks(Resources, False)
            If objState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objState2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = _
                           MyComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If objState2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objState
            End If

            ' Document parameters are restored before CloseWorkingFile is called with 1, and
            ' neither call returns a state that is checked here.
            MyComponent.TestComplete.RestoreParamDocument(userParameters)
            MyComponent.TestComplete.CloseWorkingFile(Resources, 1)

            objState = MyComponent.TestComplete.CloseOtherFiles(Resources)
            If objState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objState
            End If

            ' User parameters are restored only after the other files have closed with Ok; an
            ' earlier failure returns early and leaves them unrestored.
            MyComponent.TestComplete.RestoreUserParameters(userParameters)
            objState = MyComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If objState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objState
            End If

            ' Last check in the chain. Only when FinalTasks returns Ok does control reach the base
            ' TestComplete below.
            objState = MyComponent.TestComplete.FinalTasks(Resources)
            If objState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Deja prefixe dans le module d'erreur
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                     Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU3x8216_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception

        Finally

        End Try
        'Commentaire à conserver en global
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

#End Region

#End Region

End Class
