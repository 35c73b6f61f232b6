Imports System.Windows.Automation
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop

Partial Class AU3x8605 : Inherits AssignedUnitModel

#Region " Code généré par le Concepteur de classes "

    ''' <summary>
    ''' Constructeur - Code généré par le Concepteur de classes
    ''' </summary>
    ''' <remarks>Ne pas modifier - redéfinissez PreInit si besoin</remarks>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Filled only by PreInit. Init saves the document settings into it, and TestComplete
    ''' restores from it twice: once for the document while the working file is still open, and
    ''' once for the user after the files are closed.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Nothing until Init opens the working copy. PreTest passes this field to every document
    ''' check.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "enums"
    ''' <summary>
    ''' Each phase has its own error number, so the server can tell which phase failed from the
    ''' number alone. The values run consecutively from 74521838, and a new entry should keep
    ''' them unique.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32
        AU3x8605_PreInit_Error = 74521838
        AU3x8605_Init_Error = 74521839
        AU3x8605_InitComplete_Error = 74521840
        AU3x8605_PreTest_Error = 74521841
        AU3x8605_Test_Error = 74521842
        AU3x8605_TestComplete_Error = 74521843
        AU3x8605_isPreTest605Ok_Error = 74521844
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member only for calls made through this type. A call through an
    ''' AssignedUnitModel reference still reaches the base Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Word.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds anything other than
            ' Word.Component.Paths.
            Return CType(pioPaths, Word.Component.Paths)
        End Get
        Set(ByVal value As Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Pré-Initialise l'unité attribuée.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path of each phase, including early returns and both catch blocks, calls
        ' FinTrace before leaving, so each DebutTrace has a matching end trace. A new return
        ' must keep this pairing.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The environment is validated before the working folder is emptied. An invalid
        ' application therefore returns early and leaves the folder and the user's settings
        ' untouched.
        Try
            'Vérifie si l'environnement de test est valide
            With My.Component.PreInit.IsValidApplication(MyClass.Resources)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    ' Returning here skips SaveUserParameters, so userParameters stays
                    ' Nothing. The later phases pass it on as it is.
                    Return .Self
                End If
            End With
            'Vider le dossier avant de commencer 
            FileSystem.EmptyTheFolder(Paths.WorkingFolder(MyClass.Resources))

            'Point commun Preinit
            My.Component.PreInit.CommonTasks(MyClass.Resources.ApplicationProcessName, MyClass.Resources, Nothing)

            'Sauvegarder les paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(MyClass.Resources)

        Catch pException As WindowsApplicationException
            'Gestion des erreurs. Ajout de traces puis renvoie de l'exception au processus serveur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A plain Throw passes WindowsApplicationException on with its stack trace and its
            ' own error number. Only other exceptions are wrapped below.
            Throw

        Catch pException As Exception
            'Gestion des exceptions inconnues. Ajout de traces puis renvoie de l'exception au processus serveur
            Dim PreInitException As WindowsApplicationException

            PreInitException = _
                New WindowsApplicationException(Me.ToString, pException, _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString)
            ' The phase number lets the server tell this wrapped failure apart from those of
            ' the other phases.
            PreInitException.ErrorNumber = enuExceptionNumber.AU3x8605_PreInit_Error
            Trace.TraceError("Error : " & PreInitException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw PreInitException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base method is reached only after every step succeeded.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialise l'unité attribuée (Ouverture de document(s), positionnement).
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' The key File_DestinationName_1 names both the copied file and the file opened here.
        ' PreTest looks up the working file under the same key, so the two must stay the same.
        Try
            'Copier les fichiers avant de commencer les tests
            'Donc Dans une Variable de type FolderInfos on met le dossier Source
            Dim foldersInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(MyClass.Resources)}

            'Puis le fichier que  l'on veut copier. S'il est nommer différent dans le dossier de destination ont renseigne 
            'les 2 noms sinon, si les 2 fichiers on le même nom, on endre un seul nom en paramètre
            Dim fileInfo = New FileInfos(MyClass.Resources.GetStringValue("File_SourceName_1"), MyClass.Resources.GetStringValue("File_DestinationName_1"))

            'Ajout du fichier dans la variable fichiersInfos 
            foldersInfos.FileInfosList.Add(fileInfo)

            'Appel pour copier le ou les fichiers 
            FileSystem.FileCopy(foldersInfos)

            'Ouverture du document Source
            document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Paths.WorkingFile(MyClass.Resources, MyClass.Resources.GetStringValue("File_DestinationName_1")))
            ' The opened copy is made the active document before the view and zoom are set.
            ' PreTest later checks that it is still the active one.
            document.Activate()

            'Manage View and Zoom
            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarder les paramètres utilisateurs
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Point commun entre tous les services
            My.Component.Init.FinalTasks(MyClass.Resources, Me.Paths)

        Catch pException As WindowsApplicationException
            'Gestion des erreurs. Ajout de traces puis renvoie de l'exception au processus serveur
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch pException As Exception
            'Gestion des exceptions inconnues. Ajout de traces puis renvoie de l'exception au processus serveur
            Dim InitException As WindowsApplicationException = _
                New WindowsApplicationException(Me.ToString, pException, _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString)
            InitException.ErrorNumber = enuExceptionNumber.AU3x8605_Init_Error
            Trace.TraceError("Error : " & InitException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw InitException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Pas de modif ici
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Initialisation complémentaire de l'unité attribuée. Les autres unitiés attribuées sont déjà pré-initialisées et initialisées.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
        Catch InitCompleteEx As WindowsApplicationException
            'Gestion des erreurs. Ajout de traces puis renvoie de l'exception au processus serveur
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch pException As Exception
            'Gestion des exceptions inconnues. Ajout de traces puis renvoie de l'exception au processus serveur
            Dim InitCompleteException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString, _
                pException)
            InitCompleteException.ErrorNumber = enuExceptionNumber.AU3x8605_InitComplete_Error
            Trace.TraceError("Error : " & InitCompleteException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw InitCompleteException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Pas de modif ici
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pré-teste l'unité attribuée avant le test.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The checks run in a fixed order, and the first one that is not ReadyStateComplete is
        ' returned as is. Later checks are not run, so a cheaper or more basic check should
        ' stay ahead of the specific ones.
        Try
            'Point commun between all Services before the Test
            'Teste si le document principal est bien ouvert
            With My.Component.PreTest.CommonTasks(MyClass.Resources, False)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With

            ' This runs only once the common checks have passed, and it comes before the
            ' document and focus checks that follow.
            My.Component.ApplicationManager.Activate()

            'Récupération du document de travail
            With My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(MyClass.Resources, MyClass.Resources.GetStringValue("File_DestinationName_1")), Paths)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With

            'Teste si une autre application n'a pas pris le focus 
            With My.Component.PreTest.IsDocumentActive(Resources, document)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With

            'Test si la vue avant le test est correcte
            With My.Component.PreTest.ViewIncorrect(MyClass.Resources)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With


            'Specifique 
            '1er teste spécifique au Service Premium
            'S'il y a des signets
            With My.Component.PreTest.BookmarkExists(MyClass.Resources, document, "e01")
                ' The practice document copied in Init must contain a bookmark named e01, or
                ' PreTest stops here.
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With

            'Vérifie les formes du document
            With My.Component.PreTest.hasShapesOk(MyClass.Resources, document)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With


            ' This check runs last, so it only ever sees a document whose bookmark and shapes
            ' have already passed. Its enum number is separate from AU3x8605_PreTest_Error.
            With isPreTest605Ok(document)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return .Self
                End If
            End With

        Catch pException As WindowsApplicationException
            'Gestion des erreurs. Ajout de traces puis renvoie de l'exception au processus serveur
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch pException As Exception
            'Gestion des exceptions inconnues. Ajout de traces puis renvoie de l'exception au processus serveur
            Dim PreTestException As WindowsApplicationException = _
                New WindowsApplicationException(Me.ToString, pException, _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString)
            PreTestException.ErrorNumber = enuExceptionNumber.AU3x8605_PreTest_Error
            Trace.TraceError("Error : " & PreTestException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw PreTestException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Point commun Between all Services
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Finalise le test de l'unité attribuée après le déroulement du test.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' The order matters. Document settings are restored while the working file is still
        ' open, then the working file and any other files are closed. After that the user
        ' settings are restored, the working and parameters folders are swept, and the final
        ' tasks run.
        Try
            'Point commun between all Services after the Test
            With My.Component.TestComplete.CommonTasks(MyClass.Resources, False)
                ' Only ReadyStateError closes the files before returning. Any other incomplete
                ' state returns at once and leaves the files open.
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    'En cas d'erreur
                    If .ReadyState = ReadyState.EnuReadyState.None Then
                        'Avant de FAIL, Fermer tous les fichiers ouverts
                        With My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyClass.Resources), Paths.SourceFolder(MyClass.Resources), MyClass.Resources)
                            'S'il y a une erreur, on la FAIL
                            If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                                ' If closing the files also fails, its state is returned in
                                ' place of the common-task error.
                                Return .Self
                            End If
                        End With
                    End If
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return .Self
                End If
            End With

            'Restore User Parameters
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Closes Working File 
            My.Component.TestComplete.CloseWorkingFile(MyClass.Resources, 1)

            'Fermer tous les autres fichiers 
            With My.Component.TestComplete.CloseOtherFiles(MyClass.Resources)
                ' Returning here skips RestoreUserParameters, the folder sweep and FinalTasks.
                ' The user settings stay unrestored.
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return .Self
                End If
            End With


            'Restore User Parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'S'il reste des fichiers ouverts apres le passage de l'UA
            '(Principalement du dessin car les fichers sont fermes classiquement dans le code 
            'du Service Office), ici on les ferme à la fin pour eviter 
            'd'avoir une fenetre qui reste ouverte. Si on avait cette fenetre on ne pourrait 
            'pas lancer une Verification Globale car minibrowser 
            'ne lancerait pas un nouveau jvm pour executer VG
            With My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyClass.Resources), Paths.SourceFolder(MyClass.Resources), MyClass.Resources)
                'S'il y a une erreur, on la FAIL
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    ' The sweep covers both the working folder and the parameters folder. A
                    ' failure here still returns before FinalTasks.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return .Self
                End If
            End With


            ' The final tasks run only after every file has been closed and the settings
            ' restored.
            With My.Component.TestComplete.FinalTasks(MyClass.Resources)
                If Not (.ReadyState = ReadyState.EnuReadyState.Ok) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return .Self
                End If
            End With


        Catch pException As WindowsApplicationException
            'Gestion des erreurs. Ajout de traces puis renvoie de l'exception au processus serveur
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch pException As Exception
            'Gestion des exceptions inconnues. Ajout de traces puis renvoie de l'exception au processus serveur
            Dim TestCompleteException As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString, pException)
            TestCompleteException.ErrorNumber = enuExceptionNumber.AU3x8605_TestComplete_Error
            Trace.TraceError("Error : " & TestCompleteException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw TestCompleteException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Point commun between all Services
        Return MyBase.TestComplete
    End Function

#End Region

End Class
