' Runs one graded Word exercise through the base unit lifecycle PreInit, InitComplete, PreTest,
' Test and TestComplete. The exercise is to remove one AutoText building block from a template and
' save both the template and a working document. PreInit saves user parameters, which TestComplete
' hands back, and InitComplete records last-write times, which Test compares against. Test
' therefore only makes sense after InitComplete has run. Each phase, and both private helpers,
' pass WindowsApplicationException through unchanged and wrap any other exception with this
' class's name and its own error number.
Option Explicit On
Option Infer Off

Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports Exceptions = TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports ResourceManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Each override does its own checks and, when they all pass, returns the base implementation's
''' ready state, except Test, which returns its own Ok.
''' </summary>
Class AU3x8703
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled at the end of PreInit and passed in TestComplete to both RestoreParamDocument and
    ''' RestoreUserParameters; if PreInit returned early or failed before that step, Nothing is
    ''' passed instead.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in Test to the working document if it is already open in Word, or Nothing; cleared in
    ''' Test's Finally so no reference is kept between calls.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Last-write time of the working file, captured in InitComplete; Test reads an unchanged value
    ''' as "not saved since then". It keeps DateTime's default value if no document was open when
    ''' InitComplete ran.
    ''' </summary>
    Private documentDateTime As DateTime
    ''' <summary>
    ''' Last-write time of the template in the source folder, captured with documentDateTime and
    ''' compared in Test the same way.
    ''' </summary>
    Private templateDateTime As DateTime

#Region "Custom errors"
    ''' <summary>
    ''' Only the first member has an explicit value, so the others count up by one:
    ''' InitComplete_Error is 74521926, Test_Error 74521928 and GetOpenedDocument_Error 74521931.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8703_PreInit_Error = 74521924
        AU3x8703_Init_Error
        AU3x8703_InitComplete_Error
        AU3x8703_PreTest_Error
        AU3x8703_Test_Error
        AU3x8703_TestComplete_Error
        AU3x8703_HasBuildingBlockEntry_Error
        AU3x8703_GetOpenedDocument_Error
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gestion des dossiers de PIO
    ''' </summary>
    ''' <value>Paths</value>
    ''' <returns>Paths</returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Components.Office.V2016.Word.Component.Paths
        Get
            ' Reads and writes the pioPaths field directly; the folder and path helpers used in
            ' this class are all called through this property.
            Return pioPaths
        End Get
        Set(value As Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "InitializationTasks"

    ''' <summary>
    ''' Must complete before TestComplete for the saved user parameters to be restored, since
    ''' PreInit is the only place userParameters is assigned.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            '----------------------------------------------------------------------------------------------------
            'Objet       : Prétraitement:
            '               - Test de la présence d'Office.
            '               - Suppression des fichiers dans le sous répertoire JALRALOR.
            '               - Sauvegarde des paramètres utilsateurs.
            ' Paramètres : -
            ' Retour     : AssignedUnit.ReadyState
            '----------------------------------------------------------------------------------------------------
            Dim ready As AssignedUnit.ReadyState
            ' The application check comes first; a non-Ok state is returned as is, so the folder
            ' is not emptied and userParameters is not saved in that case.
            ready = My.Component.PreInit.IsValidApplication(Resources)
            'Test de la présence d'Office
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Return (ready)
            End If

            'Suppression des fichiers dans le sous répertoire de l'application.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

            'Gestion de la tache à 100 %
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'Sauvegarde des  paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As Exceptions.WindowsApplicationException
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and error number 74521924 and
            ' traced as an error before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType().ToString), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exError
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above succeeded; the base class then decides the final
        ' ready state.
        Return (MyBase.PreInit)
    End Function

    ''' <summary>
    ''' Captures the two reference timestamps that Test later compares against; it has no other
    ''' effect on state.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            '----------------------------------------------------------------------------------------------------
            'Objet       : Initialisation:
            '               - Récupère les dates de modification du modèle et du document de travail
            '               
            ' Paramètres : -
            ' Retour     : AssignedUnit.ReadyState
            '----------------------------------------------------------------------------------------------------
            'récupére les dates de modification du modèle et du document de ouvert
            If (My.Component.ApplicationManager.Application.Documents.Count > 0) Then
                ' Both timestamps are taken only when Word has at least one document open;
                ' otherwise the fields keep their previous values, and Test compares against
                ' those.
                documentDateTime = File.GetLastWriteTime(Path.Combine(Paths.WorkingFolder(Resources), Me.Resources.GetStringValue("File_DestinationName_1")))
                ' The template is read from the source folder, the same folder PreInit emptied,
                ' under the second destination name.
                templateDateTime = File.GetLastWriteTime(Path.Combine(Paths.SourceFolder(Resources, False), Me.Resources.GetStringValue("File_DestinationName_2")))
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521926 and traced before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType().ToString), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exError
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Refuses to start the test while the working document or the template is already open. The
    ''' checks run in a fixed order and the first non-Ok state is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            '----------------------------------------------------------------------------------------------------
            'Objet       : Prétraitement du test.
            ' Paramètres : -
            ' Retour     : AssignedUnit.ReadyState
            '----------------------------------------------------------------------------------------------------
            Dim objReadyState As AssignedUnit.ReadyState

            ' Common pre-test tasks run before Word is activated; a non-Ok result returns without
            ' activating Word or checking either file.
            objReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (objReadyState)
            End If

            'Rafraichissement de la liste des groupes d'insertions automatiques.
            My.Component.ApplicationManager.Activate()

            'Le document de travail ne doit pas être ouvert
            objReadyState = My.Component.PreTest.hasDocument(Paths.WorkingFolder(Resources), Me.Resources.GetStringValue("File_DestinationName_1"), Resources)
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (objReadyState)
            End If

            'Le modèle ne doit pas être ouvert
            objReadyState = My.Component.PreTest.hasTemplate(Paths.SourceFolder(Resources, False), Me.Resources.GetStringValue("File_DestinationName_2"), Resources)
            ' Only reached after the working-document check passed, so when both files are open
            ' the caller gets the working document's state.
            If (objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return (objReadyState)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521927 and traced before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType().ToString), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exError
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' All three checks passed; the base class gives the final state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the exercise through checks in a fixed order, each of which returns Ok with a
    ''' message. Score is 0 on every return except the last, which requires four things: the working
    ''' document is closed, both files were written since InitComplete, and the entry is absent from
    ''' the template.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Declared outside the Try so Finally can close it whenever the template was opened,
        ' including on early returns and exceptions.
        Dim modelDocument As Microsoft.Office.Interop.Word.Document = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        'Initialization du resultat du test.
        result = New Interfaces.AssignedUnit.Result
        ' result is replaced before any check, so a Result object passed in by the caller is never
        ' reused.
        Try
            '.NET NamedParameter
            'Aide: https://msdn.microsoft.com/fr-fr/library/dd264739.aspx
            'Aide: https://msdn.microsoft.com/en-us/library/dd264739.aspx
            '----------------------------------------------------------------------------------------------------
            'Objet       : Tester si : 
            '              - l'insertion automatique Point751 n'est toujours pas présente dans le modèle
            '              - Le fichier de travail n'est pas ou plus modifié par rapport à la version de départ
            ' Paramètres : -
            ' Retour     : AssignedUnit.ReadyState
            '----------------------------------------------------------------------------------------------------
            'Appel GetOpenedDocument (fichier déjà ouvert)
            document = GetOpenedDocument(Me.Resources.GetStringValue("File_DestinationName_1"), False)
            ' The working document is matched on its bare file name, not its folder, so a document
            ' with the same name opened from elsewhere also counts as open.
            If (document IsNot Nothing) Then

                ' While the document is still open, only the message varies. SRF is used when its
                ' attached template still has the entry, D when it does not, and the score is 0
                ' either way.
                If HasBuildingBlockEntry(document, Me.Resources) Then 'Ok l'utilisateur n'a pas validé l'exercice
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                    Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
                End If

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Le document ne doit pas avoir été modifié 
            If (System.IO.File.GetLastWriteTime(Path.Combine(Paths.WorkingFolder(Resources), Me.Resources.GetStringValue("File_DestinationName_1"))) = documentDateTime) Then
                ' An equal timestamp means the working file was not written after InitComplete,
                ' giving message B; this check comes before the template's, so when neither file
                ' was saved the user sees B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Le modèle ne doit pas avoir été modifié 
            If (System.IO.File.GetLastWriteTime(Path.Combine(Paths.SourceFolder(Resources, False), Me.Resources.GetStringValue("File_DestinationName_2"))) = templateDateTime) Then
                ' The working file was saved but the template was not, giving message C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'Le fichier de travail n'est pas ouvert.
            'Le modèle n'est pas ouvert
            modelDocument = My.Component.ApplicationManager.Application.Documents.Open(
                        FileName:=System.IO.Path.Combine(Paths.SourceFolder(Resources, False), Me.Resources.GetStringValue("File_DestinationName_2")),
                        Visible:=False)

            ' The template is opened hidden only after both timestamp checks, and the entry is
            ' looked up through the opened document's attached template.
            If HasBuildingBlockEntry(modelDocument, Me.Resources) Then 'Ok l'utilisateur n'a pas validé l'exercice
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            'C'est ok, (l'insertion automatique Point751 a été supprimée du modèle)
            result.Score = 100
            ' Full score: the working file is closed and was saved, the template was saved, and
            ' the entry is no longer found.
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521928 and traced before being thrown; Finally still
            ' runs afterwards.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType().ToString), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_Test_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exError
        Finally
            'Libération de l'objet document
            document = Nothing
            ' Finally also runs on every early Return above, so the hidden template is closed
            ' without saving whichever message was chosen. document is only dropped, not closed,
            ' because this method did not open it.
            If modelDocument IsNot Nothing Then
                modelDocument.Close(SaveChanges:=False)

            End If
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Reached only after the full-score branch, since every other outcome returned or threw
        ' inside the Try.
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    ''' <summary>
    ''' Cleans up after the test. On success it restores settings and closes files in order, and the
    ''' first failing step's state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            '----------------------------------------------------------------------------------------------------
            'Objet       : Résoudre une erreur de manipulation de l'utilisateur.
            '              Le document ayant été modifié et sauvegardé, l'utilsateur lui
            '              renvoi bêtement un message de réussite.
            ' Paramètres : -
            ' Retour     : AssignedUnit.ReadyState
            '----------------------------------------------------------------------------------------------------
            Dim ready As AssignedUnit.ReadyState
            ' The common tasks decide the path: Ok runs the full restore sequence below. Any other
            ' state is returned unchanged, after closing the exercise files when that state is
            ' None.
            ready = My.Component.TestComplete.CommonTasks(Resources, False)

            'Gestion du cas le plus courant
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                If (ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    'Suppression d'un document éventuellement ouvert
                    'Fermeture de tous les fichiers situés dans les sous répertoires de PIO.
                    Dim closeReady As AssignedUnit.ReadyState
                    ' For None, files open from the working and source folders are closed; if that
                    ' fails, its state is returned instead of None.
                    closeReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    ' A non-Ok close result replaces the original state, so the caller sees the
                    ' closing failure rather than None.
                    If (closeReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return (closeReady)
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (ready)
            End If

            'Restauration des paramètres de travail
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            'Fermeture des documents autres que le fichier de travail.
            ready = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document parameters are restored and the working file closed before other files are
            ' closed. A failure here returns before user parameters are restored, leaving them as
            ' the exercise set them.
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (ready)
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de tous les fichiers situés dans les sous répertoires de PIO.
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            ' The folder sweep runs after user parameters are restored, so those are already back
            ' even if closing fails here.
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (ready)
            End If

            'Opération exécutés à la fin du testcomplete
            ready = My.Component.TestComplete.FinalTasks(Resources)
            ' Final tasks run only when every earlier step returned Ok.
            If (ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (ready)
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521929 and traced before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType().ToString), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exError
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The full sequence succeeded; the base class gives the final state.
        Return (MyBase.TestComplete)
    End Function
#End Region

#Region "Private"

    ''' <summary>
    ''' True when the template attached to document holds the expected AutoText entry in the
    ''' JALRALOR category. Other exceptions are wrapped with HasBuildingBlockEntry_Error.
    ''' </summary>
    Private Function HasBuildingBlockEntry(document As Microsoft.Office.Interop.Word.Document, unitResources As V1.ResourceManager) As Boolean
        'prerequis: l'insertion automatique est créée dans le documant passé en référence
        '           dans ce cas la colonne à pour valeur l'id de l'insertion automatique 0|1|10020
        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasBuildingBlockEntry")

        ' Declared outside the loop and reassigned for each entry read.
        Dim buildingBlock As Microsoft.Office.Interop.Word.BuildingBlock = Nothing

        Try
            ' Word collections are indexed from 1, and the upper bound is read once when the loop
            ' starts. With no entries, the loop body never runs and the method returns False.
            For nbIndex As Integer = 1 To CType(document.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Count
                ' AttachedTemplate is cast again on each pass; each item read is a separate call
                ' into Word.
                buildingBlock = CType(document.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Item(nbIndex)
                ' Plain And does not short-circuit, so all three properties are read for every
                ' entry. Type and entry name match case-insensitively, but the category must be
                ' exactly "JALRALOR".
                If (buildingBlock.Type.Name.ToLower = unitResources.GetStringValue("Var_AutoTextField").ToLower) And
                    (buildingBlock.Name.ToLower = unitResources.GetStringValue("Var_AutoTextId").ToLower) And
                     (buildingBlock.Category.Name = "JALRALOR") Then
                    ' Returns on the first match, so later entries are not read.
                    TraceHelp.FinTrace(Me.GetType().ToString(), "HasBuildingBlockEntry")
                    Return True
                End If
            Next
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasBuildingBlockEntry")
            ' No entry matched all three conditions, including when the collection was empty.
            Return False

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasBuildingBlockEntry")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521930 and traced before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue durant la vérification de la présence de l'insertion automatique du point 703"), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_HasBuildingBlockEntry_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasBuildingBlockEntry")
            Throw exError
        End Try
    End Function

    ''' <summary>
    ''' Returns the first document in Word's Documents collection whose name matches fileName, or
    ''' Nothing when none does. hasFullPath chooses between comparing normalised full paths and
    ''' comparing bare file names.
    ''' </summary>
    Private Function GetOpenedDocument(fileName As String, Optional hasFullPath As Boolean = True) As Microsoft.Office.Interop.Word.Document

        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetOpenedDocument")

        Try

            For Each _document As Microsoft.Office.Interop.Word.Document In My.Component.ApplicationManager.Application.Documents
                If hasFullPath = True Then
                    ' In full-path mode each FullName passes through formatLocalSkyDrivePath and
                    ' then encodePath and is lowercased, so fileName must already be in that same
                    ' encoded form; only its case is ignored.
                    If (Paths.encodePath(Paths.formatLocalSkyDrivePath(_document.FullName, Resources, "")).ToLower <> fileName.ToLower) Then
                        Continue For
                    Else
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetOpenedDocument", "document")
                        Return _document
                    End If
                Else
                    ' In name mode only the file name is compared, without the lowercasing used
                    ' above; Test uses this mode.
                    If (_document.Name = fileName) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "GetOpenedDocument", "document")
                        Return _document
                    End If
                End If


            Next
            ' Also reached when no document is open at all.
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetOpenedDocument", "Nothing")
            Return Nothing
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetOpenedDocument")
            Throw
        Catch ex As Exception
            ' Wrapped with error number 74521931 and traced before being thrown.
            Dim exError As New WindowsApplicationException(String.Format("Une erreur est survenue dans la fonction GetOpenedDocument du point 703"), ex)
            exError.ErrorNumber = enuExceptionNumber.AU3x8703_GetOpenedDocument_Error
            System.Diagnostics.Trace.TraceError(String.Format("Error : {0}", exError.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "GetOpenedDocument")
            Throw exError
        End Try
    End Function

#End Region

End Class
