Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions

Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Classe du composant powerpoint pour la gestion de l'exercice pour Powerpoint 2013
''' </summary>
Friend Class AU2x6114
    Inherits AssignedUnitModel

#Region "Declarations"


    Protected Shadows Property Paths() As Paths
        Get
            ' CType fails with an InvalidCastException if pioPaths holds an object that is not
            ' a Paths. Nothing passes through as Nothing. Because the property uses Shadows,
            ' code holding the base type still reaches the base member.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    Private userParameters As Tools.UserParameters   ' informations sur les paramétrages de l'utilisateur
    Private stateShape As Tools.Tag.ShapeState
    ''' <summary>
    ''' This is the paragraph count of slide 2, shape 2, taken in InitComplete before the
    ''' learner edits anything. PreTest compares it with the shape found by its tag. It stays 0
    ''' until InitComplete runs.
    ''' </summary>
    Private numberParagraphs As Integer = 0
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Implementing"

#Region "ReadOnly properties"

    ''' <summary>
    ''' Nothing for a structure gives its default value, Guid.Empty.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "PreInit Method"

    ''' <summary>
    ''' Retourne si l'initialisation s'est bien passée
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' Cette méthode n'est exécutée que si l'application est installée
    ''' </para>
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '-- test si l'application est installée
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Each early return hands the failing state to the caller and skips the remaining
            ' steps. In that case userParameters is not saved, and the later restore calls
            ' receive Nothing.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            '-- Test ob geoffnetes dialog vorhanden
            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            '-- Test und ggf. schließen von Prozessen
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            '-- wenn keine fehler aufgetret sind, Parameter merken
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            '--------------------------------------------------------------------------------------


            '-- Test des enregistrements dans la base de registre
            state = My.Component.PreInit.FinalTasks(Me.Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Cas d'un problème a la fin de la PreInit
                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is passed on unchanged so that its own error
            ' number is kept. Any other exception is wrapped with the number of this phase.
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim MyCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The error number identifies the phase in which the wrapped exception occurred.
            MyCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_PreInit_Error)
            '>>> LOG EXCEPTION
            Trace.TraceError("Error : " & MyCustomException.ToString)
            '>>> END LOG
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyCustomException
            '-------------------------------------------------------------------------------------------
        End Try

        '-------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        '-------------------------------------------------------------------------------------------
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init Method"

    ''' <summary>
    ''' Retourne si l'initialisation s'est bien passée
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' Cette méthode n'est exécutée que si l'application est installée
    ''' </para>
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' --- Déclaration des variables

        Dim fileinfos As Client.Plugin.Base.Component.FileInfos
        Dim folderinfos As Client.Plugin.Base.Component.FolderInfos

        Try

            ' CommonTasks runs before any file is copied, so an early return leaves the
            ' destination folder untouched.
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)

            ' On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Instanciation des variables usines
            folderinfos = New Client.Plugin.Base.Component.FolderInfos

            'Chemins sources et destination des fichiers
            folderinfos.SourceFolder = Me.Paths.SourceFilePath
            folderinfos.DestinationFolder = Me.Paths(Resources)

            'Fichier
            fileinfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Liste des fichiers à copier
            folderinfos.FileInfosList.Add(fileinfos)

            'Copie physique du fichier
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderinfos, False)

            'Ouverture de l'application Powerpoint
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du document
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            'Maximisation de la fenêtre
            If Not presentation Is Nothing Then
                ' This assumes ActiveWindow is the window of the presentation just opened. The
                ' Open call requests a window (last argument msoTrue) and opens the file
                ' writable and with its own title (ReadOnly and Untitled are msoFalse), which
                ' the FileSave commands in InitComplete rely on.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '-- Sauvegarde les paramètres utilisateur
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            '----------------------------------------------------------

            'Split du fichier si besoin
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Cas d'un problème a la fin de la PreInit
                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_Init_Error)
            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myCustomException
            '-------------------------------------------------------------------------------------------
        Finally
            fileinfos = Nothing
            folderinfos = Nothing
        End Try

        '-------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function


#End Region

#Region "InitComplete Method"

    ''' <summary>
    ''' Retourne si l'initialisation s'est bien passée
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' Cette méthode n'est exécutée que si l'application est installée
    ''' </para>
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '-- Boîte de dialogue du Fichier initial fermé ?

            My.Component.InitComplete.CommonTasks(presentation)

            '----------------------------------------------------------

            '-- Tag powerpoint avec le shape et le nombre de paragraphes

            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 2, False)

            'Affiche le document en mode normal
            My.Component.ApplicationManager.Application.ActiveWindow.ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal

            'Contrôle du nombre de paragraphes et tagage
            numberParagraphs = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.Paragraphs.Count

            Dim orginalLanguage As Microsoft.Office.Core.MsoLanguageID
            ' The original language is read before the temporary switch so it can be written
            ' back. The file saved by the second FileSave then keeps the learner's text in its
            ' original language.
            orginalLanguage = My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.LanguageID

            'Pour ne pas déclancher l'extension Orthodidacte à l'ouverture.
            My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.LanguageID = Microsoft.Office.Core.MsoLanguageID.msoLanguageIDEnglishUS

            ' The first save stores the file with the text marked as English (US). The pause
            ' sits between the two saves so the first one can complete before the language is
            ' switched back.
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            Thread.Sleep(1000)

            My.Component.ApplicationManager.Application.ActivePresentation.Slides(2).Shapes(2).TextFrame.TextRange.LanguageID = orginalLanguage
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            '----------------------------------------------------------

            Dim state As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '-- Cas d'un problème a la fin de la PreInit
                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_InitComplete_Error)
            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myCustomException
            '-------------------------------------------------------------------------------------------
        End Try

        '-------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest Method"

    ''' <summary>
    ''' Retourne si l'initialisation s'est bien passée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Test si le document enfant existe
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate(False)


            'Test si le document enfant existe
            state = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Test si le fichier Powerpoint est actif
            state = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Test si le document enregistré contient des tags
            state = My.Component.PreTest.TagOk(Resources, presentation)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Test si le nombre de slides est correct
            state = My.Component.PreTest.SlidesOk(Resources, presentation, 5)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Vérifie la présence des shapes des points à tester
            state = My.Component.PreTest.TagShapeOk(Resources, presentation, 2, "JALRALOR2", stateShape, False)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' IsNumberparagraphOK below reads stateShape.ShapeIndex, which is only
                ' available after TagShapeOk has received stateShape. So this check must stay
                ' before it.
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Test si le nombre de paragraphes est correct
            state = My.Component.PreTest.IsNumberparagraphOK(Resources, presentation, 2, stateShape.ShapeIndex, numberParagraphs)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Reached when the tagged shape no longer has the paragraph count stored in
                ' InitComplete, for example after the learner merged or split lines.
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Split du fichier si besoin
            state = My.Component.PreTest.FinalTasks(Resources)

            'On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                '-- quitte si pas d'installation
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state

            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_PreTest_Error)
            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myCustomException
            '-------------------------------------------------------------------------------------------
        End Try

        '-------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test Method"

    ''' <summary>
    ''' Retourne si le test est réussi
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' objCommon supplies the FindText used by Test, which works on TextFrame2 ranges.
        Dim objCommon As New Tools.Common

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' result is replaced before the Try, so after an exception the caller holds this empty
        ' Result and not the one it passed in.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            'Recherche du nombre d'occurrences de chaque mot de la liste du point :
            'Valider avec le correcteur centrale tous les mots erronés enseignés
            Dim numberFindedTextFalse1 As Integer = 0
            Dim numberFindedTextFalse2 As Integer = 0
            'Valider avec Rechercher puis supprimer tous les mots exotiques enseignés
            Dim numberFindedTextTrue1 As Integer = 0
            Dim numberFindedTextTrue2 As Integer = 0

            ' The words come from all shapes of slide 2 that have a text frame, not only the
            ' tagged shape. The "True" counters hold occurrences of the Var_WrongWord values,
            ' and the "False" counters hold occurrences of the Var_CorrectWord values.
            For i As Integer = 1 To presentation.Slides.Item(2).Shapes.Count
                If presentation.Slides.Item(2).Shapes.Item(i).HasTextFrame = Microsoft.Office.Core.MsoTriState.msoTrue Then
                    numberFindedTextTrue1 += objCommon.FindText(presentation.Slides.Item(2).Shapes.Item(i).TextFrame2.TextRange, Me.Resources.GetStringValue("Var_WrongWord1"), False)
                    numberFindedTextTrue2 += objCommon.FindText(presentation.Slides.Item(2).Shapes.Item(i).TextFrame2.TextRange, Me.Resources.GetStringValue("Var_WrongWord2"), False)

                    numberFindedTextFalse1 += objCommon.FindText(presentation.Slides.Item(2).Shapes.Item(i).TextFrame2.TextRange, Me.Resources.GetStringValue("Var_CorrectWord1"), False)
                    numberFindedTextFalse2 += objCommon.FindText(presentation.Slides.Item(2).Shapes.Item(i).TextFrame2.TextRange, Me.Resources.GetStringValue("Var_CorrectWord2"), False)
                End If
            Next

            'Il existe des mots erronés exotiques -> Fautes
            If numberFindedTextTrue1 > 0 Or numberFindedTextTrue2 > 0 Then
                ' Any remaining wrong word is checked first, so it fails with Html_Response_A
                ' even when both correct words are also present.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                ' The returned state is Ok whenever the check itself ran. A failed exercise
                ' shows only in result.Score and result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Il existe des autres mots erronés -> Fautes
            If numberFindedTextFalse1 = 0 Or numberFindedTextFalse2 = 0 Then
                ' Reached only when no wrong word is left. Both correct words must each appear
                ' at least once, so deleting a wrong word without retyping it correctly still
                ' scores 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch myWindowsApplicationException As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_Test_Error)
            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myCustomException
            '-------------------------------------------------------------------------------------------
        Finally
            objCommon = Nothing
        End Try

        '------------------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        '------------------------------------------------------------------------------------------------------
    End Function

#End Region

#Region "TestComplete Method"

    ''' <summary>
    ''' Retourne si l'initialisation s'est bien passée
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' This branch is for a state other than Ok. Open files in the destination and
            ' template folders are closed only when the state is Error. Application settings
            ' are restored in every case, but presentation settings and dictionaries are not.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Ferme le fichier dans le dossier source
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    'On quitte si on a un problème
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                'Remise des paramètres utilisateur
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Remise des paramètres utilisateur
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            ' Fermeture du fichier courant
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Presentation settings are restored while the working file is still open,
            ' mirroring Init, where they were saved after the file was opened. Application
            ' settings are restored only after the other files are closed.
            state = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Remise des paramètres utilisateur
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Ferme le fichier dans le dossier source
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            ' This runs after every file in the destination and template folders has been
            ' closed and before the application is quit for a hidden presentation.
            RestoreDictionnaries()

            'Quitte l'environnement de l'application si document chargé caché
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Split du fichier si besoin
            state = My.Component.TestComplete.FinalTasks(Resources, Paths)

            ' On quitte si on a un problème
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch myWindowsApplicationException As WindowsApplicationException
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
            '-------------------------------------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------------------------------------
            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myCustomException.ErrorNumber = CInt(enuExceptionNumber.AU2x6114_TestComplete_Error)
            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)
            '-------------------------------------------------------------------------------------------
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myCustomException
            '-------------------------------------------------------------------------------------------
        Finally
            ' These fields are cleared on every exit, including early returns and exceptions.
            ' After TestComplete, Test and PreTest cannot use the old presentation, and a new
            ' run must go through Init again.
            presentation = Nothing
            stateShape = Nothing
        End Try

        '-------------------------------------------------------------------------------------------
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Functions"

#Region "FindText"

    ''' <summary>
    ''' This returns the number of matching words in textRange. With twoWords set, it counts
    ''' adjacent word pairs instead of single words. Errors other than
    ''' WindowsApplicationException are wrapped without an error number.
    ''' </summary>
    Public Function FindText(ByVal textRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal textToFind As String, Optional ByVal twoWords As Boolean = False) As Integer

        Dim iNbrFind As Integer = 0

        Trace.WriteLine("DEBUT function FindText")
        Trace.Indent()

        Try

            If twoWords Then
                'Parcours des couples de mots le long du texte (un mot + n° à droite)
                For i As Integer = 1 To textRange.Words.Count - 1
                    ' Here the pair is joined before trimming, so only outer spaces are
                    ' dropped, and the comparison is case-sensitive. For example, "Page " +
                    ' "3" gives "Page 3". A range with fewer than two words never enters the
                    ' loop and returns 0.
                    If (textRange.Words(i).Text + textRange.Words(i + 1).Text).Trim = textToFind Then
                        iNbrFind += 1
                    End If
                Next
            Else
                'Parcours des mots le long du texte
                For i As Integer = 1 To textRange.Words.Count
                    ' Trim drops the spaces a word range carries. Only the range text is
                    ' lowercased before comparing, while textToFind is lowercased on the
                    ' right-hand side, so the match ignores case. An empty range returns 0.
                    If textRange.Words(i).Text.ToLower.Trim = textToFind.ToLower Then
                        iNbrFind += 1
                    End If
                Next
            End If

            'Affectation sur sortie Trace
            Trace.TraceInformation("Retour : " & iNbrFind)

            Return iNbrFind


        Catch ex As WindowsApplicationException

            Throw

        Catch ex As Exception

            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " & Me.GetType.ToString, ex)

            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)

            Throw myCustomException
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function FindText")
        End Try

    End Function

#End Region

#Region "RestoreDictionnaries"

    ''' <summary>
    ''' This removes both Var_WrongWord values from every custom dictionary listed for the
    ''' current user. It prevents the words added to a dictionary during the exercise from being
    ''' accepted as correct later. The registry key is opened read-only. If the key is missing,
    ''' nothing is changed.
    ''' </summary>
    Private Sub RestoreDictionnaries()
        '*****************************************************************************************
        ' NOM:  RestoreDictionnaries
        ' BUT:  Restaurer les dictionnaires personnalisés
        '*****************************************************************************************

        Dim objRegLocal As Microsoft.Win32.RegistryKey = Nothing
        Dim oListVal As New List(Of RegistryValue)
        Dim oValue As RegistryValue
        ' A registry value that holds no backslash is a bare file name, taken from the default
        ' folder. For example, "CUSTOM.DIC" becomes the ApplicationData folder &
        ' "\Microsoft\UProof\CUSTOM.DIC". A value containing a backslash is used as a full
        ' path.
        Dim sValue As String

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "RestoreDictionnaries")

        Try

            'Ouverture de la clé des dictionnaires personnalisés dans la base de registre
            objRegLocal = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries", False)

            'Si la clé n'existe pas, il n'y a rien à restaurer
            If Not objRegLocal Is Nothing Then

                'S'il y a des dictionnaires de personnalisés
                oListVal = GetDicRegistryValues(objRegLocal)

                'Pour chaque dictionnaire personnalisé
                For Each oValue In oListVal

                    'S'il dispose déjà d'un chemin complet
                    If oValue.Value.ToString.Contains("\") Then

                        'On enregistre juste le nom du fichier ainsi que son chemin d'emplacement
                        sValue = oValue.Value.ToString

                    Else

                        'On enregistre l'emplacement avec le nom du fichier (emplacement par défaut)
                        sValue = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\UProof\" & oValue.Value.ToString

                    End If

                    'Suppression des mots ajoutés par les élèves durant le test
                    DeleteDicoWords(sValue, Resources.GetStringValue("Var_WrongWord1"), Resources.GetStringValue("Var_WrongWord2"))

                Next

                'Referme les clés de registre
                objRegLocal.Close()
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw


        Catch ex As Exception

            Dim MyCustomException As New WindowsApplicationException("Une erreur est survenue durant la fonction RestoreDictionnaries", ex)

            '>>> LOG EXCEPTION
            Trace.TraceError("Error : " & MyCustomException.ToString)
            '>>> END LOG

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "RestoreDictionnaries")
            Throw MyCustomException


        Finally
            'Libère la mémoire
            If objRegLocal IsNot Nothing Then objRegLocal.Close()
            objRegLocal = Nothing
            oListVal = Nothing

        End Try

    End Sub

#Region "Registry Function"

    ''' <summary>
    ''' Avoir la liste des valeurs de dictionnaires de la clé HKCU\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries
    ''' </summary>
    ''' <param name="regKey">La clé des dictionnaires personnalisés</param>
    ''' <returns>A list which contains all values from the register</returns>
    Private Function GetDicRegistryValues(ByVal regKey As RegistryKey) As List(Of RegistryValue)

        '*****************************************************************************************
        ' NOM: Private Function GetDicRegistryValues(ByVal regKey As RegistryKey) As List(Of RegistryValue)
        ' BUT: Avoir la liste des valeurs de dictionnaires depuis HKCU\Software\Microsoft\Shared Tools\Proofing Tools\1.0\Custom Dictionaries
        '*****************************************************************************************

        Dim oReturnList As New List(Of RegistryValue)
        Dim sValueReg As String

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "GetDicRegistryValues")

        ' Only values of kind String whose data ends in ".dic", ignoring case, are kept. Other
        ' kinds such as DWORD are skipped before GetValue().ToString is called. A key with no
        ' values gives an empty list, never Nothing.
        Try

            'Parcourt les values de la clé passée en argument
            For Each sValueReg In regKey.GetValueNames

                'Si la value est un dictionnaire d'exclusion
                If (regKey.GetValueKind(sValueReg) = RegistryValueKind.String) AndAlso _
                    (regKey.GetValue(sValueReg).ToString.ToLower.EndsWith(".dic")) Then

                    'L'enregistre dans la liste
                    oReturnList.Add(New RegistryValue(sValueReg, regKey.GetValueKind(sValueReg), regKey.GetValue(sValueReg)))

                End If

            Next sValueReg

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues", "oReturnList")

            Return oReturnList

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw

        Catch ex As Exception

            Dim MyCustomException As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction GetDicRegistryValues du point : " & Me.GetType.ToString, ex)

            '>>> LOG EXCEPTION
            Trace.TraceError("Error : " & MyCustomException.ToString)
            '>>> END LOG

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "GetDicRegistryValues")
            Throw MyCustomException

        End Try

    End Function

    ''' <summary>
    ''' This holds one registry value as read, with its name, kind and data, so the caller can
    ''' use the data without going back to the key.
    ''' </summary>
    Private Class RegistryValue

        Public Sub New(ByVal name As String, ByVal type As RegistryValueKind, ByVal value As Object)
            Me.Name = name
            Me.Type = type
            Me.Value = value
        End Sub

        Public Property Type() As Microsoft.Win32.RegistryValueKind
        Public Property Name() As String
        Public Property Value() As Object

    End Class

#End Region

#Region "DeleteDicoWords"

    ''' <summary>
    ''' This rewrites FileDico without the given words. A missing file returns without any
    ''' change. With no words passed, the file is read and written back unchanged.
    ''' </summary>
    Private Sub DeleteDicoWords(ByVal FileDico As String, ByVal ParamArray WordsToDelete As String())

        Dim objStreamReader As StreamReader = Nothing
        Dim strWordList As String = ""
        Dim objStreamWrite As StreamWriter = Nothing

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "DeleteDicoWords")

        Try

            'Teste l'existence du dico
            If Not File.Exists(FileDico) Then Exit Sub

            ' The file is read and rewritten as UTF-16 (Encoding.Unicode) so the encoding
            ' stays the same after the rewrite.
            objStreamReader = New StreamReader(FileDico, Encoding.Unicode)
            strWordList = objStreamReader.ReadToEnd


            objStreamReader.Close()

            strWordList = strWordList.Replace(Chr(10), "")

            'Boucle pour suppression de tous les mots
            For i As Integer = 0 To WordsToDelete.Length - 1
                ' A word is removed only where it is directly followed by a carriage return,
                ' and the match is case-sensitive. For example, with the word "abc", the text
                ' "abc" & CR & LF & "xyz" & CR & LF becomes "xyz" & CR & LF. An entry
                ' that is the last line of the file and has no line break after it is kept.
                strWordList = strWordList.Replace(WordsToDelete(i) & Chr(13), "")
            Next

            ' Each word is written back with its CR LF, as Office writes its dictionaries.
            strWordList = strWordList.Replace(Chr(13), vbCrLf)

            'Réécriture des mots dans le fichier
            objStreamWrite = New StreamWriter(FileDico, False, Encoding.Unicode)

            ' The writer is opened with append set to False, so the file is replaced by the
            ' filtered text.
            objStreamWrite.Write(strWordList)

            objStreamWrite.Close()

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw

        Catch ex As Exception

            Dim myCustomException As New WindowsApplicationException("Une erreur est survenue durant la phase du DeleteDicoWords de la classe : " & Me.GetType.ToString, ex)


            ' LOG EXCEPTION
            Trace.TraceError("Error : " & myCustomException.ToString)

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "DeleteDicoWords")
            Throw myCustomException
        Finally
            If objStreamReader IsNot Nothing Then objStreamReader.Close()
            objStreamReader = Nothing
            strWordList = Nothing
            If objStreamWrite IsNot Nothing Then objStreamWrite.Close()
            objStreamWrite = Nothing
        End Try

    End Sub

#End Region

#End Region

#End Region

#Region "enumerations"
    ''' <summary>
    ''' There is one number per phase, running consecutively. Each must stay distinct so a
    ''' logged error can be traced to its phase.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6114_PreInit_Error = 22492486
        AU2x6114_Init_Error = 22492487
        AU2x6114_InitComplete_Error = 22492488
        AU2x6114_PreTest_Error = 22492489
        AU2x6114_Test_Error = 22492490
        AU2x6114_TestComplete_Error = 22492491
    End Enum

#End Region
End Class
