' Prepares, checks and tears down one Word exercise unit as overrides of the base unit's lifecycle
' phases, run in the order PreInit, Init, InitComplete, PreTest, TestComplete. PreInit checks the
' application, empties the working folder and saves the user's settings. Init copies the source
' document into that folder, opens it and applies the initial view. InitComplete snapshots the
' document theme, and PreTest runs a chain of checks where the first non-Ok result stops the chain
' and is returned. TestComplete restores the saved settings and closes files. Fields set in
' earlier phases are read by later ones, so the phases depend on this order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Model = TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Partial Friend Class AU3x8606
    Inherits AssignedUnitModel

#Region "Private Enumerations"

    ''' <summary>
    ''' Each phase has its own error number, so a wrapped exception's ErrorNumber identifies the
    ''' phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8606_PreInit_Error = 74521845
        AU3x8606_Init_Error = 74521846
        AU3x8606_InitComplete_Error = 74521847
        AU3x8606_PreTest_Error = 74521848
        AU3x8606_Test_Error = 74521849
        AU3x8606_TestComplete_Error = 74521850
        AU3x8606_isPreTest606Ok_Error = 74521851
    End Enum


#End Region

#Region "Private Attributes"
    ''' <summary>
    ''' Captured in PreInit, passed to SaveParamDocument in Init, and later given to both restore
    ''' calls in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Assigned in Init when the working copy is opened; InitComplete and PreTest dereference it,
    ''' so calling them before Init raises an exception, which they wrap with their own error
    ''' number.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Theme snapshot taken in InitComplete; PreTest compares it with the document's current theme.
    ''' </summary>
    Private initThemeProperties As Array
#End Region

    ''' <summary>
    ''' In Visual Basic, returning Nothing from a property of structure type yields that structure's
    ''' default value, not a null reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Shadows hides any base member named Paths; reads and writes go through pioPaths, so this
    ''' class and its base share the same value.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Every exit path, whether an early return, a rethrow or normal completion, calls FinTrace
    ''' before leaving, so each DebutTrace is paired with one FinTrace.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie la présence de l'application Word
            Dim preInitResult As AssignedUnit.ReadyState
            ' If the application check fails, its result is returned at once, so the folder is not
            ' emptied and userParameters stays unset.
            preInitResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            If preInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitResult
            End If

            'Vide le répertoire de travail
            Model.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'Ferme tout programme utilise pour cette fonctionalité 
            ' et qui a été ouvert par erreur par l'élève 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Prépare le décor.
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown as is,
            ' keeping its own error number and stack trace; only other exceptions are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its cause stays visible in
            ' the traced ToString output.
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_PreInit_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Excpetion
        End Try

        ' Reached only when every step succeeded; the base class supplies the Ok result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'on retourne une instance de la classe Model.AssignedUnit.ReadyState
        'avec une donnée membre ReadState égale à Success
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the source file into the working folder first, then opens the copy from that folder,
    ''' so the opened path must use the same File_DestinationName_1 resource as the copy.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try block so the Finally clause can reach it.
        Dim fileInfo As Model.Component.FileInfos

        Try
            'Copie le fichier source dupliquer dans le répertoire de travail

            Dim Facility As New Model.Component.FolderInfos

            ' The copy goes from the source folder to the working folder that PreInit emptied.
            Facility.SourceFolder = Paths.SourceFilePath
            Facility.DestinationFolder = Paths.WorkingFolder(Me.Resources)


            ' Both names come from resources, so the copy's name can differ from the source's
            ' name.
            fileInfo = New Model.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))


            Facility.FileInfosList.Add(fileInfo)

            ' The file must be copied before the Open call below, which opens the copy rather than
            ' the source.
            Model.Component.FileSystem.FileCopy(Facility)

            'Lancement du test
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes the working copy the active document before the view and parameter
            ' steps below run on it.
            Me.document.Activate()

            'Personnalisation
            My.Component.Init.ManageInitialView(Paths)
            ' Gets the settings captured in PreInit, so PreInit must have completed successfully
            ' beforehand.
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_Init_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Excpetion
        Finally
            ' Runs on success and on failure alike; it clears only the local reference.
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        'on retourne une instance de la classe Model.AssignedUnit.ReadyState
        'avec une donnée membre ReadState égale à Success
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Stores the theme snapshot that PreTest's isCorrectTheme uses later, so this must run after
    ''' Init has opened the document and before PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim officeThemeClass As New Tools.OfficeTheme
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '----------------------
            'Sauvegarde du thème sur la version 2013 (valide la non-interactivité, et le maintien du choix du thème)
            initThemeProperties = officeThemeClass(document.DocumentTheme)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw
        Catch ex As Exception
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_InitComplete_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Excpetion
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        'on retourne une instance de la classe Model.AssignedUnit.ReadyState
        'avec une donnée membre ReadState égale à Success
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first result whose ReadyState is not Ok;
    ''' later checks run only when every earlier one passed, and success comes from the base class.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim preTestResult As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


            'Pré-test neutre
            preTestResult = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' When the common checks fail, the application is not activated and the document is
            ' not examined.
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If


            'Ouvre le manager en avant plan et avec les paramètres de base
            My.Component.ApplicationManager.Activate()

            'Teste l'existence du fichier en cours
            preTestResult = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The document is located by the same working-file path that Init opened.
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If


            'Vérifie si le document est actif et affecte le document à la propriété
            preTestResult = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If

            'Teste l'affichage correct du mode lecture
            preTestResult = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If

            'Cherche le signet e01
            preTestResult = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, {"e01"})
            ' The bookmark is given as a one-element array, so only the bookmark named e01 is
            ' required.
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If

            'Vérifie que le premier objet permet de lancer l'unité
            'les autres doivent composés le schéma
            preTestResult = My.Component.PreTest.hasShapesOk(Me.Resources, Me.document)
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return preTestResult
            End If

            ' Unit-specific check, run after the generic shape check has passed.
            preTestResult = isPreTest606Ok(Me.document)
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

            ' Compares the current theme with the snapshot from InitComplete; if
            ' initThemeProperties was never set, what this check does with it depends on
            ' isCorrectTheme.
            preTestResult = My.Component.PreTest.isCorrectTheme(Me.Resources, Me.initThemeProperties, Me.document.DocumentTheme)
            If preTestResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_PreTest_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Excpetion
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        'on retourne une instance de la classe Model.AssignedUnit.ReadyState
        'avec une donnée membre ReadState égale à Success
        Return MyBase.PreTest
    End Function
    ''' <summary>
    ''' Cleanup order matters: document settings are restored while the working file is still open,
    ''' the file is then saved and closed, other files are closed, application preferences are
    ''' restored, the working folders are cleared, and the final tasks run last.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim resultTestComplete As AssignedUnit.ReadyState
        Try
            'Exécute les tâches communes
            resultTestComplete = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A non-Ok common result ends the phase; the folder cleanup runs only when that result
            ' is None.
            If resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Ferme toutes  les fenêtres ouvertes par erreur
                If resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If this cleanup itself fails, its result is returned instead of the
                    ' common-task result.
                    Dim resultCloseAllFilesInJalralorFolders As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If resultCloseAllFilesInJalralorFolders.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return resultCloseAllFilesInJalralorFolders
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' When the cleanup succeeds, or the state was not None, the original common-task
                ' result is returned.
                Return resultTestComplete
            End If

            'Restaure les paramètres utilisateur liés au document
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Sauvegarde le document etferme les fichiers
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 2)

            'Ferme les autres fichier de travail
            resultTestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before the application preferences are restored.
            If resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return resultTestComplete
            End If

            'Restaure les préférences utilisateur de l'application
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs the same folder cleanup again, this time on the success path, after files and
            ' preferences are handled.
            resultTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return resultTestComplete
            End If

            'Remet à null toutes les variables instanciées par JALRALOR_MANAGER
            resultTestComplete = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' Any non-Ok result from the final tasks is returned in place of the base success
            ' result.
            If resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return resultTestComplete
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Excpetion As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Excpetion.ErrorNumber = CInt(enuExceptionNumber.AU3x8606_TestComplete_Error)
            Trace.TraceError("Error : " & Excpetion.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Excpetion
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        'on retourne une instance de la classe Model.AssignedUnit.ReadyState
        'avec une donnée membre ReadState égale à Success
        Return MyBase.TestComplete()
    End Function

#Region "Méthodes privées"


    ''' <summary>
    ''' Returns True only when the text colour is the Accent1 scheme colour and the text has an
    ''' outer shadow with a vertical offset of 2 and a transparency of 0.57.
    ''' </summary>
    Private Function isCorrectStyle(ByVal fontText As Microsoft.Office.Interop.Word.Font) As Boolean
        ' Or does not short-circuit, so every font property is read even after one has already
        ' failed. Values are rounded to two decimals before comparison: an OffsetY of 1.996 rounds
        ' to 2.00 and passes, 2.006 rounds to 2.01 and fails, and a Transparency of 0.574 rounds
        ' to 0.57 and passes.
        If _
            (fontText.TextColor.Type <> Microsoft.Office.Core.MsoColorType.msoColorTypeScheme) Or
            (fontText.TextColor.ObjectThemeColor <> Microsoft.Office.Interop.Word.WdThemeColorIndex.wdThemeColorAccent1) Or
            (fontText.TextShadow.Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow) Or
            (Math.Round(fontText.TextShadow.OffsetY, 2) <> 2) Or
            (Math.Round(fontText.TextShadow.Transparency, 2) <> CDbl(0.57)) _
        Then
            Return False
        Else
            Return True
        End If
    End Function


#End Region

End Class
