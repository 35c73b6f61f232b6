' Drives one assessed Word exercise through the plugin lifecycle. It prepares the environment,
' copies a source file into a working folder and opens it, sets the view, checks the user's work
' before the test, and tidies up afterwards. Each overridden phase returns an
' AssignedUnit.ReadyState, stops early with any non-Ok state from a helper, and otherwise returns
' the base class result. The user settings saved in PreInit are used in Init and restored in
' TestComplete, and the document opened in Init is the one PreTest inspects, so PreInit, Init,
' InitComplete, PreTest and TestComplete must run in that order. The PreTest check accepts the
' document's first picture only if its line and shadow match fixed values and it carries no
' cropping.
Option Explicit On

'Assembly
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.My.Component


Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

''' <summary>
''' Overrides the AssignedUnitModel lifecycle phases; each phase records its start and end through
''' TraceHelp, including on early returns and rethrows, so every exit path pairs DebutTrace with
''' FinTrace.
''' </summary>
Friend Class AU3x6608
    Inherits AssignedUnitModel
#Region "Constantes"
    ''' <summary>
    ''' Error codes attached to wrapped exceptions; later members count up by one from the first, so
    ''' Init_Error is 22372199, PreTest_Error is 22372201 and isPictureCrop_Error is 22372206.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU3x6608_PreInit_Error = 22372198
        AU3x6608_Init_Error
        AU3x6608_InitComplete_Error
        AU3x6608_PreTest_Error
        AU3x6608_Test_Error
        AU3x6608_TestComplete_Error
        AU3x6608_isPreTest608Ok_Error
        AU3x6608_isCorrectStyle_Error
        AU3x6608_isPictureCrop_Error
    End Enum
#End Region
#Region "Variables"
    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters, then passed to SaveParamDocument in Init and to
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete; it stays Nothing if PreInit
    ''' returns early or throws before that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set when Init opens the copied working file, then handed to the PreTest helpers and to
    ''' isPreTest608Ok.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region
#Region "Proprietes"
    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member of the same name, so code in this class reads and writes pioPaths
    ''' through this property, while callers holding a base-typed reference reach the base member
    ''' instead.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
    ''' <summary>
    ''' Checks the application first and returns that state unchanged if it is not Ok, so the
    ''' working folder is emptied and user parameters are saved only for a valid application. A
    ''' WindowsApplicationException passes through untouched; any other exception is wrapped with
    ''' PreInit_Error, logged and thrown.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "PreInit")

        Try
            Dim oInitStatus As AssignedUnit.ReadyState
            oInitStatus = My.Component.PreInit.IsValidApplication(Me.Resources)

            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreInit")
                Return oInitStatus
            End If

            'Vider le répertoire de travail
            FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            'Process Word correct
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Réglages de l'application (toujours vrai dans toutes nos unités)
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack trace, so errors already
            ' numbered by helpers are not renumbered here.
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            ' The original exception becomes the inner exception, so its details stay in the
            ' logged text.
            poCustEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", [GetType].ToString), poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_PreInit_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", poCustEx.ToString()))
            TraceHelp.FinTrace([GetType].ToString, "PreInit")
            Throw poCustEx
        End Try
        TraceHelp.FinTrace([GetType].ToString, "PreInit")
        ' Reached only when every step succeeded; the phase's final state comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source path into the working folder
    ''' under File_DestinationName_1, opens that copy in Word and activates it, then applies the
    ''' view settings and document parameters. The open must follow the copy because it targets the
    ''' destination name inside the working folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "Init")

        Dim oFolderInfo As FolderInfos
        Dim loFileInfos As FileInfos

        Try
            'Création de l'objet FolderInfos
            oFolderInfo = New FolderInfos
            'Passage du répertoire source
            oFolderInfo.SourceFolder = Paths.SourceFilePath
            'Passage du répertoire de destination
            oFolderInfo.DestinationFolder = Paths.WorkingFolder(Resources)

            'Iteration sur Filecopy
            'Passage du Nom du fichier source et du nom du fichier de destination

            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' FileCopy receives the source and destination folders together with this one-entry
            ' list of file name pairs.
            oFolderInfo.FileInfosList.Add(loFileInfos)

            FileSystem.FileCopy(oFolderInfo)

            'Ouverture du document Word
            document = ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activation du documanet contenant les erreurs
            document.Activate()

            'Gestion des réglages initiaux de la vue
            My.Component.Init.ManageInitialView(Paths)

            'Nettoyage de document 
            My.Component.Init.SaveParamDocument(userParameters)

            'Tâches liées à l'objet Init
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", [GetType].ToString), poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_Init_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", poCustEx.ToString()))
            TraceHelp.FinTrace([GetType].ToString, "Init")
            Throw poCustEx
        Finally
            ' The locals are cleared whether the phase succeeds or throws; the opened document
            ' stays referenced through the document field.
            oFolderInfo = Nothing
            loFileInfos = Nothing
        End Try

        TraceHelp.FinTrace([GetType].ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Scrolls the active window and hides picture placeholders and spelling and grammar marks in
    ''' the active document, which at this point is the one Init activated. Failures other than
    ''' WindowsApplicationException are wrapped with InitComplete_Error.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "InitComplete")

        Try
            'Affichage des erreurs
            ApplicationManager.Application.ActiveWindow.SmallScroll(4)
            ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString, poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & poCustEx.ToString())
            TraceHelp.FinTrace([GetType].ToString, "InitComplete")
            Throw poCustEx
        End Try
        TraceHelp.FinTrace([GetType].ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#Region "PreTest"
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state: common tasks, Word
    ''' activation and retrieval of the working file, active document, view, the two named
    ''' bookmarks, and finally the picture check. Because the picture check comes last, its warning
    ''' appears only once the document and bookmarks have been confirmed.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "PreTest")
        Try
            Dim oInitStatus As AssignedUnit.ReadyState
            oInitStatus = My.Component.PreTest.CommonTasks(Resources)
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If

            'Activation Word
            ApplicationManager.Activate()
            'Ouverture du document
            oInitStatus = My.Component.PreTest.GetDocument(Resources, Me.document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the working file path rebuilt from File_DestinationName_1,
            ' which is the same path Init opened.
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If
            'Activation du document
            oInitStatus = My.Component.PreTest.IsDocumentActive(Resources, Me.document)
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If

            'Vue correcte
            oInitStatus = My.Component.PreTest.ViewIncorrect(Resources)
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If

            'Vérifie la présence des bookmarks
            oInitStatus = My.Component.PreTest.BookmarkExists(Resources, Me.document, "e01", "s01")
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If

            'Vérifie le pré-test - distinction 6.06.08. 
            oInitStatus = isPreTest608Ok(document)
            ' A ShowDialogAndStartAgain state from isPreTest608Ok is returned as is, carrying the
            ' warning message to the caller.
            If oInitStatus.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "PreTest")
                Return oInitStatus
            End If

        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", [GetType].ToString), poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_PreTest_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", poCustEx.ToString()))
            TraceHelp.FinTrace([GetType].ToString, "PreTest")
            Throw poCustEx
        End Try
        TraceHelp.FinTrace([GetType].ToString, "PreTest")
        ' When every check passes, the result is whatever the base PreTest returns.
        Return MyBase.PreTest()

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleans up after the test. On success it restores the document settings, closes the working
    ''' file and other files, restores user settings, closes everything in the working and source
    ''' folders, and runs the final check, returning the first non-Ok state it meets.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "TestComplete")
        Try
            Dim oState As AssignedUnit.ReadyState
            oState = My.Component.TestComplete.CommonTasks(Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers the folder-wide close, so
                ' files are not left open; a failing close state replaces None as the result, and
                ' otherwise None is returned.
                If oState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRes As AssignedUnit.ReadyState
                    oRes = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
                    If oRes.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                        Return oRes
                    End If
                End If
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return oState
            End If

            'Nettoyage de document 
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' Document parameters are restored and the working file is closed before the remaining
            ' files are closed and the user parameters restored.
            oState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return oState
            End If

            'Réglages de l'application
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de tous les fichiers dans les dossiers Jalralor
            oState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return oState
            End If

            'Vérification des fichiers et des sous - dossiers dans le dossier de travail
            oState = My.Component.TestComplete.FinalTasks(Resources)
            ' FinalTasks runs last, after every file in the working and source folders has been
            ' closed.
            If oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace([GetType].ToString, "TestComplete")
                Return oState
            End If

        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", [GetType].ToString), poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_TestComplete_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", poCustEx.ToString()))
            TraceHelp.FinTrace([GetType].ToString, "TestComplete")
            Throw poCustEx
        End Try
        TraceHelp.FinTrace([GetType].ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Returns True when the given Shape or InlineShape has a solid single line of weight 15 points
    ''' with no transparency, and a black outer shadow with transparency 0.7, no rotation with the
    ''' shape and the fixed blur value. Every property is read even after a mismatch, because each
    ''' test only clears bRes.
    ''' </summary>
    Private Function isCorrectStyle(ByVal Shape As Object) As Boolean

        Dim bRes As Boolean = True
        TraceHelp.DebutTrace([GetType].ToString, "isCorrectStyle")
        Try
            ' An object that is neither a Shape nor an InlineShape skips both branches and returns
            ' True.
            If TypeOf Shape Is Microsoft.Office.Interop.Word.Shape Then
                ' The weight target is (3 / 4) * 20, which is 15, so a line of 14.9 or 15.5 points
                ' fails.
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Line
                    'Pointillés
                    If .Weight <> (3 / 4) * 20 Then
                        bRes = False
                    End If

                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then
                        bRes = False
                    End If
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then
                        bRes = False
                    End If
                    If .Transparency <> 0 Then
                        bRes = False
                    End If

                End With

                ' Shadow values are compared by exact equality against Single constants, so a
                ' transparency read back as anything other than the Single nearest 0.7 fails the
                ' test.
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).Shadow
                    'couleur

                    If .ForeColor.RGB <> 0 Then
                        bRes = False
                    End If

                    'Décalage perspective
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then
                        bRes = False
                    End If

                    'Transparence
                    If .Transparency <> Convert.ToSingle(0.7) Then
                        bRes = False
                    End If

                    'Ombrage
                    If .RotateWithShape <> Microsoft.Office.Core.MsoTriState.msoFalse Then
                        bRes = False
                    End If
                    'taille : amincir
                    If .Blur <> Convert.ToSingle(5.11811) Then
                        bRes = False
                    End If

                End With

                TraceHelp.FinTrace([GetType].ToString, "isCorrectStyle", "Retour : " & bRes.ToString)
                Return bRes
            ElseIf TypeOf Shape Is Microsoft.Office.Interop.Word.InlineShape Then
                ' Applies the same checks as the Shape branch, read through the InlineShape's Line
                ' and Shadow.
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Line
                    'Pointillés
                    If .Weight <> (3 / 4) * 20 Then
                        bRes = False
                    End If

                    If .DashStyle <> Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid Then
                        bRes = False
                    End If
                    If .Style <> Microsoft.Office.Core.MsoLineStyle.msoLineSingle Then
                        bRes = False
                    End If
                    If .Transparency <> 0 Then
                        bRes = False
                    End If
                End With

                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).Shadow
                    'couleur

                    If .ForeColor.RGB <> 0 Then
                        bRes = False
                    End If

                    'Décalage perspective
                    If .Style <> Microsoft.Office.Core.MsoShadowStyle.msoShadowStyleOuterShadow Then
                        bRes = False
                    End If

                    'Transparence

                    If .Transparency <> Convert.ToSingle(0.7) Then
                        bRes = False
                    End If

                    'Ombrage
                    If .RotateWithShape <> Microsoft.Office.Core.MsoTriState.msoFalse Then
                        bRes = False
                    End If
                    'taille : amincir
                    If .Blur <> Convert.ToSingle(5.11811) Then
                        bRes = False
                    End If
                End With

            End If

            TraceHelp.FinTrace([GetType].ToString, "isCorrectStyle", "Retour : " & bRes.ToString)
            Return bRes
        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "isCorrectStyle")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException("Une erreur est survenue durant la vérification du style appliqué à une shape", poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_isCorrectStyle_Error, Integer)
            Trace.TraceError("Error : " & poCustEx.ToString())
            TraceHelp.FinTrace([GetType].ToString, "isCorrectStyle", "False")
            ' An unexpected error yields False, so isPreTest608Ok treats the picture as badly
            ' styled and shows the warning instead of failing the phase.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns True when any of the four crop margins is non-zero; only a picture with all margins
    ''' at zero returns False. For example, CropLeft 0, CropRight 2 and the others 0 give True. An
    ''' object of neither type returns True.
    ''' </summary>
    Private Function isPictureCrop(ByVal Shape As Object) As Boolean

        Dim bRes As Boolean = True
        TraceHelp.DebutTrace([GetType].ToString, "isPictureCrop")
        Try

            If TypeOf Shape Is Microsoft.Office.Interop.Word.Shape Then
                With CType(Shape, Microsoft.Office.Interop.Word.Shape).PictureFormat
                    ' And, unlike AndAlso, reads all four crop values before deciding.
                    If .CropLeft = 0 And .CropRight = 0 And .CropTop = 0 And .CropBottom = 0 Then
                        bRes = False
                    End If
                End With
                TraceHelp.FinTrace([GetType].ToString, "isPictureCrop", "Retour : " & bRes.ToString)
                Return bRes
            ElseIf TypeOf Shape Is Microsoft.Office.Interop.Word.InlineShape Then
                With CType(Shape, Microsoft.Office.Interop.Word.InlineShape).PictureFormat
                    If .CropLeft = 0 And .CropRight = 0 And .CropTop = 0 And .CropBottom = 0 Then
                        bRes = False
                    End If
                End With
            End If

            TraceHelp.FinTrace([GetType].ToString, "isPictureCrop", "Retour : " & bRes.ToString)
            Return bRes
        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "isPictureCrop")
            Throw
        Catch poEx As Exception
            Dim poCustEx As WindowsApplicationException
            poCustEx = New WindowsApplicationException("Une erreur est survenue durant la vérification du rognage de l'image pour le point 607", poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_isPictureCrop_Error, Integer)
            Trace.TraceError("Error : " & poCustEx.ToString())
            TraceHelp.FinTrace([GetType].ToString, "isPictureCrop", "True")
            ' An unexpected error counts as cropped, which likewise leads isPreTest608Ok to show
            ' the warning.
            Return True
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Pré-test du point 6.06.08 : l'image du document (première forme flottante, sinon première
    ''' image en ligne) doit avoir le style attendu sans être rognée ; sinon avertissement et
    ''' l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function isPreTest608Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace([GetType].ToString, "isPreTest608Ok")
        Try
            Dim picture As Object = Nothing
            ' Floating shapes take priority: if the document has any, the first one is checked and
            ' inline shapes are ignored, and with neither kind, picture stays Nothing.
            If document.Shapes.Count > 0 Then
                picture = document.Shapes(1)
            ElseIf document.InlineShapes.Count > 0 Then
                picture = document.InlineShapes(1)
            End If

            ' OrElse stops at the first failing test, so neither helper is called for Nothing, and
            ' isPictureCrop is skipped when the style is already wrong. For example, a correct
            ' style with CropTop 3 still returns the warning.
            If picture Is Nothing OrElse Not isCorrectStyle(picture) OrElse isPictureCrop(picture) Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Resources.GetStringValue("General_Message_D")
                message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                TraceHelp.FinTrace([GetType].ToString, "isPreTest608Ok", "ShowDialogAndStartAgain")
                ' The message built from the resource strings travels inside the returned state
                ' for the caller to show.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TraceHelp.FinTrace([GetType].ToString, "isPreTest608Ok", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch poCustomEx As WindowsApplicationException
            TraceHelp.FinTrace([GetType].ToString, "isPreTest608Ok")
            Throw
        Catch poEx As Exception
            ' Errors other than WindowsApplicationException are wrapped with isPreTest608Ok_Error
            ' and rethrown, and PreTest then passes them on unchanged.
            Dim poCustEx As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 608", poEx)
            poCustEx.ErrorNumber = CType(enuExceptionNumber.AU3x6608_isPreTest608Ok_Error, Integer)
            Trace.TraceError("Error : " & poCustEx.ToString())
            TraceHelp.FinTrace([GetType].ToString, "isPreTest608Ok")
            Throw poCustEx
        End Try
    End Function

End Class
