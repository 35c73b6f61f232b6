' Prepares a Word document for one check point and restores the environment afterwards, driven
' through the lifecycle overrides inherited from AssignedUnitModel. PreInit validates the
' application, empties the source folder and saves the user's application settings into
' userParameters. Init copies the source file into the working folder, opens that copy into the
' document field and saves the document settings through userParameters, so PreInit must have run
' first. InitComplete adjusts the view, PreTest chains readiness checks on the opened document,
' and TestComplete restores the settings and closes files. Each override returns the first non-Ok
' ready state it meets and reaches the base implementation only when every step passed. Two
' private helpers test a Shape or InlineShape for an exact line and shadow format and for
' cropping.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Imports Microsoft.Office.Interop

Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports System.Web


Partial Friend Class AU3x8608
    Inherits AssignedUnitModel

#Region "Structures propres à l'AU"
    ''' <summary>
    ''' Filled by PreInit and read back by Init, to save the document settings, and by TestComplete,
    ''' to restore both kinds of settings. It stays unset if PreInit returned before reaching the
    ''' save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working copy opened in Init. PreTest passes it to the document, activation and bookmark
    ''' checks and to isPreTest608Ok.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Constructeur"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per lifecycle step or helper, so a logged
    ''' error points back to the method that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x8608_PreInit_Error = 74521860
        AU3x8608_Init_Error = 74521861
        AU3x8608_InitComplete_Error = 74521862
        AU3x8608_PreTest_Error = 74521863
        AU3x8608_Test_Error = 74521864
        AU3x8608_TestComplete_Error = 74521865
        AU3x8608_isPreTest608Ok_Error = 74521866
        AU3x8608_isCorrectStyle_Error = 74521867
        AU3x8608_isPictureCrop_Error = 74521868
    End Enum
#End Region

#Region "Properties"
    ''' <summary>
    ''' Get the GUID of the class
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        <System.Diagnostics.DebuggerNonUserCode()> Get

#If DEBUG Then
            ' Only DEBUG builds expose a fixed identifier. Other builds return Nothing, which VB
            ' turns into the default value of the Guid structure.
            Return New System.Guid("{DED63BC3-CB56-488e-855D-D80742FE6575}")
#Else
            Return Nothing
#End If
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        <System.Diagnostics.DebuggerNonUserCode()> Get
            ' Exposes the inherited pioPaths field under its concrete Paths type. The setter
            ' writes that same field, so base code and this class share one object.
            Return CType(pioPaths, Component.Paths)
        End Get
        <System.Diagnostics.DebuggerNonUserCode()> Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Etapes de vie du composant"
    ''' <summary>
    ''' Check the environment before to launch the tests
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace, so each DebutTrace for "PreInit" gets a matching
        ' end trace whether the method returns early, throws or completes.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
                ' A non-Ok state here stops PreInit before the folder is emptied or the settings
                ' are saved, so userParameters stays unset.
                Dim oReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                    Return oReadyState
                End If

                ' Videdage du dossier de travail
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources, False))

                ' Exécution des tâches communes à l'ensemble des points de contrôle
                My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

                ' Sauvegarde du paramétrage de l'application
                userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException pass through unchanged,
            ' which keeps their error number. Only other exception types are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure inside the Try is wrapped with the class name, tagged with the
            ' PreInit error number and logged before being thrown, so such failures reach callers
            ' as WindowsApplicationException.
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_PreInit_Error
            Trace.TraceError("Error : " & resultException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw resultException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded, and the base result becomes the result of
        ' the phase.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init the conditions before the start of the tests
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on both the success and the
        ' failure path.
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' The source is the source file path and the destination is the working folder, both
            ' taken from Paths.
            Dim oFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' The list handed to FileCopy holds this single entry, which pairs the names stored
            ' under File_SourceName_1 and File_DestinationName_1, so one file is copied into the
            ' working folder.
            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Ouverture du document de travail
            Me.document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating right after Open makes the later calls on ActiveWindow and
            ' ActiveDocument, such as those in InitComplete, act on this working copy.
            Me.document.Activate()

            ' Gérer les vues initiales
            My.Component.Init.ManageInitialView(Paths)

            ' Sauvegarde du paramétrage du document
            My.Component.Init.SaveParamDocument(userParameters)

            ' Exécution des tâches communes à l'ensemble des points de contrôle
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Same wrapping as in PreInit, but with the Init error number. The message text is
            ' identical to the one in InitComplete, so only the error number tells the two apart
            ' in the logs.
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_Init_Error
            Trace.TraceError("Error : " & resultException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw resultException
        Finally
            ' Runs on every exit path, including the rethrows above.
            oFileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init is reached only after the copy, the open and the view steps have all
        ' succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Do the action after the init but before the tests
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The active window is the working copy's window only because Init activated that
            ' document.
            Dim oWindows As Microsoft.Office.Interop.Word.Window = ApplicationManager.Application.ActiveWindow
            ' Word's SmallScroll takes the number of lines to scroll down as its first argument,
            ' so this moves the view down four lines.
            oWindows.SmallScroll(4)

            ' Supprimer l'affichage des placeholder d'image
            ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            ' These two settings, like the placeholder setting above, change only how the document
            ' is displayed, not its content.
            ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' The message matches the one in Init, so only the InitComplete error number
            ' distinguishes the two in the logs.
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_InitComplete_Error
            Trace.TraceError("Error : " & resultException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw resultException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Etapes d 'execution du composant"

    ''' <summary>
    ''' Executed before the test to be sure of minimum condition for the start of quality control
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' The checks run in a fixed order and the first non-Ok state is returned at once, so each
        ' later check runs only on a document that passed every earlier one.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' Pour chaque test à réaliser
                ' Exécution des vérifications communes à l'ensemble des points de contrôle
                oReadyState = My.Component.PreTest.CommonTasks(Resources, False)
                ' A failure in the common checks returns before ApplicationManager.Activate is
                ' ever called.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                '---------------------------------------------------------------------------
                ' Gestion du document
                '---------------------------------------------------------------------------
                ' Activer l'application
                ApplicationManager.Activate()

                ' Recupération du document
                oReadyState = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                ' GetDocument receives both the stored document and the expected working file
                ' path, built from the same resource name that Init used.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' Activer le document
                oReadyState = My.Component.PreTest.IsDocumentActive(Resources, Me.document)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                '---------------------------------------------------------------------------
                ' Manipulation de vues
                '---------------------------------------------------------------------------

                ' Controle que la vue n'est pas en mode page large
                oReadyState = My.Component.PreTest.ViewIncorrect(Resources)
                ' Unlike the document checks around it, ViewIncorrect is passed only Resources.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                '-----------------------------------------------------------------------------
                ' Les signets
                '-----------------------------------------------------------------------------
                oReadyState = My.Component.PreTest.BookmarkExists(Resources, Me.document, New String() {"e01", "s01"})
                ' Both bookmarks, e01 and s01, are passed in one array to a single check.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If

                ' This last check runs only once all the generic checks have passed, and a non-Ok
                ' result from it is returned as is.
                oReadyState = isPreTest608Ok(Me.document)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If
        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_PreTest_Error
            Trace.TraceError("Error : " & resultException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw resultException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when all six checks have returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Close the documents and restore the environment after the tests
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Teardown order matters. The document settings are restored and the working file is
        ' closed before the other files, then the application settings are restored and the
        ' remaining files in the working and source folders are closed before FinalTasks runs.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
                Dim oReadyState As AssignedUnit.ReadyState

                ' Exécution des tâches communes à l'ensemble des points de contrôle
                oReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
                ' Ok falls through to the full teardown below. None only closes the files in both
                ' folders and then returns None, or the close failure. Any other state returns at
                ' once with no cleanup.
                Select Case oReadyState.ReadyState
                    Case AssignedUnit.ReadyState.EnuReadyState.Ok
                        ' Si le document est ouvert, il suffit de le fermer sans sauvegarder pour ne pas perdre les traces
                    Case AssignedUnit.ReadyState.EnuReadyState.None
                        ' Si le document n'est pas ouvert, on ferme tous les fichiers ouverts des dossiers de l'application
                        Dim oCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                        ' A failed close takes precedence over the None state.
                        If oCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                            Return oCloseReadyState
                        End If
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' Returns the None state itself, so the caller still learns that no
                        ' document was open.
                        Return oReadyState
                    ' Any other state skips the restore and close steps entirely.
                    Case Else
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyState
                End Select

                '---------------------------------------------------------------------------
                ' Fermeture du document
                '---------------------------------------------------------------------------
                ' Annulation du paramétrage du document
                My.Component.TestComplete.RestoreParamDocument(userParameters)

                ' Fermer le document sans sauvegarder
                My.Component.TestComplete.CloseWorkingFile(Resources, 1)

                ' Fermer tous les autres fichiers ouverts
                oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                ' A failure here returns before the application settings are restored and before
                ' the folders are swept.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                '---------------------------------------------------------------------------
                ' Restauration de l'environnement
                '---------------------------------------------------------------------------
                ' Annulation du paramétrage de l'application
                My.Component.TestComplete.RestoreUserParameters(userParameters)

                ' Fermer tous les fichiers ouverts des dossiers de l'application
                oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                ' On the Ok path the folder sweep runs only after the working file and the other
                ' files have been closed.
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If

                oReadyState = My.Component.TestComplete.FinalTasks(Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If
        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Same wrapping pattern as the other phases, tagged with the TestComplete error
            ' number.
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_TestComplete_Error
            Trace.TraceError("Error : " & resultException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw resultException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when the restores, the closes and FinalTasks have all returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Determine if the Shape has the good visual"

    ''' <summary>
    ''' Returns True only if a Shape or InlineShape matches every expected line and shadow value. An
    ''' object of any other type skips both blocks and returns True. Errors other than
    ''' WindowsApplicationException are logged and turned into False instead of being thrown.
    ''' </summary>
    Private Function isCorrectStyle(ByVal Shape As Object) As Boolean
        ' The result starts True and each mismatch only clears it, so every property is still read
        ' after the first mismatch, and a single mismatch is enough to give False.
        Dim result As Boolean = True

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isCorrectStyle")

        Try
            If TypeOf Shape Is Microsoft.Office.Interop.Word.Shape Then
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Line
                    ' The comparisons are exact: a Weight of 15 passes and 15.01 fails. The same
                    ' holds for the Single values 0.7 and 5.11811 below.
                    If .Weight <> 15 Then result = False
                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then result = False
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then result = False

                    If .Transparency <> 0 Then result = False
                End With
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Shadow
                    ' ForeColor.RGB must equal 0 exactly, so any other value fails the check.
                    If .ForeColor.RGB <> 0 Then result = False
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then result = False
                    ' CSng makes both sides Single, so the Transparency that is read must equal
                    ' the Single nearest 0.7 bit for bit.
                    If .Transparency <> CSng(0.7) Then result = False

                    ' RotateWithShape must be msoFalse, so msoTrue or a mixed value fails.
                    If .RotateWithShape <> Microsoft.Office.Core.MsoTriState.msoFalse Then result = False
                    If .Blur <> CSng(5.11811) Then result = False
                End With

                ' The Shape branch returns here, so the InlineShape branch is never evaluated for
                ' a Shape.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "Retour : " & result.ToString)
                Return result
            End If

            ' Same checks for an InlineShape, which Word exposes with its own Line and Shadow
            ' members, hence the separate cast.
            If TypeOf Shape Is Microsoft.Office.Interop.Word.InlineShape Then
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Line
                    If .Weight <> 15 Then result = False
                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then result = False
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then result = False

                    If .Transparency <> 0 Then result = False
                End With
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Shadow
                    If .ForeColor.RGB <> 0 Then result = False
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then result = False
                    If .Transparency <> CSng(0.7) Then result = False

                    If .RotateWithShape <> Microsoft.Office.Core.MsoTriState.msoFalse Then result = False
                    If .Blur <> CSng(5.11811) Then result = False
                End With
            End If

            ' Shared exit for an InlineShape and for objects of neither type, which keep the
            ' initial True.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "Retour : " & result.ToString)
            Return result

        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle")
            Throw
        Catch ex As Exception
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du style appliqué à une shape", ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_isCorrectStyle_Error
            Trace.TraceError("Error : " & resultException.ToString)

            ' The error is logged but swallowed, so a shape whose format cannot be read counts as
            ' not correctly styled.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isCorrectStyle", "False")
            Return False
        End Try
    End Function

#End Region

#Region "Determine if the Shape has picture crop"

    ''' <summary>
    ''' Returns True when the picture has a non-zero crop on any side. A Shape and an InlineShape
    ''' are handled alike, and other objects return True. Errors other than
    ''' WindowsApplicationException are logged and reported as True.
    ''' </summary>
    Private Function isPictureCrop(ByVal Shape As Object) As Boolean
        ' Defaulting to True means that anything not shown to be uncropped, including other object
        ' types, counts as cropped.
        Dim result As Boolean = True

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isPictureCrop")

        Try
            If TypeOf Shape Is Microsoft.Office.Interop.Word.Shape Then
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).PictureFormat
                    ' Only all four sides at 0 clears the result. For example, CropLeft 2 with the
                    ' other three at 0 gives True. VB's And evaluates all four reads.
                    If .CropLeft = 0 And .CropRight = 0 And .CropTop = 0 And .CropBottom = 0 Then result = False
                End With

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "Retour : " & result.ToString)
                Return result
            End If

            If TypeOf Shape Is Microsoft.Office.Interop.Word.InlineShape Then
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).PictureFormat
                    If .CropLeft = 0 And .CropRight = 0 And .CropTop = 0 And .CropBottom = 0 Then result = False
                End With
            End If

            ' Shared exit for an InlineShape and for objects of neither type.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "Retour : " & result.ToString)
            Return result

        Catch resultException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop")
            Throw
        Catch ex As Exception
            Dim resultException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification du rognage de l'image pour le point 607", ex)
            resultException.ErrorNumber = enuExceptionNumber.AU3x8608_isPictureCrop_Error
            Trace.TraceError("Error : " & resultException.ToString)

            ' Unlike isCorrectStyle, a read failure here is reported as cropped (True), so the two
            ' helpers fail in opposite directions.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isPictureCrop", "True")
            Return True
        End Try

    End Function

#End Region


End Class
