Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState
Imports TelbeFen.Common.Exceptions
Imports cApplication = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.ApplicationManager
Imports cPreInit = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreInit
Imports cInit = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Init
Imports cPretest = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.PreTest
Imports cTest = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.Test
Imports cTestComplete = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component.TestComplete
Imports System.Windows.Automation
Imports System.Drawing
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Core

Friend Class AU3x8607
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.AssignedUnitModel


#Region " Variables de la classe "

    Private userParameters As AssignedUnits.Tools.UserParameters

    ' Document Word contenant le résultat à vérifier
    Dim document As Document = Nothing

#End Region


#Region "Enumérations"

    ''' <summary>
    ''' Each phase has its own number, from 74521852 to 74521859, so a wrapped error shows which
    ''' step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8607_PreInit_Error = 74521852
        AU3x8607_Init_Error = 74521853
        AU3x8607_InitComplete_Error = 74521854

        AU3x8607_PreTest_Error = 74521855
        AU3x8607_Test_Error = 74521856
        AU3x8607_TestComplete_Error = 74521857
        AU3x8607_isJALRALORPicture_Error = 74521858
        AU3x8607_CountPicture_Error = 74521859
    End Enum

#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Proprité qui fait le lien entre la gestion des paths officiels / particuliers
    ''' </summary>
    ''' <value>Path</value>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' DirectCast throws if pioPaths is not a Word Component.Paths. The setter writes to
            ' the same base field.
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region "Méthodes"

#Region "PreInit"

    ''' <summary>
    ''' Actions à effectuer avant même l'initialisation de l'application pour la partie concernée
    ''' </summary>
    ''' <remarks>
    ''' Vérifications de base, fichiers et dossiers de travail, chargement des ressources ...
    ''' </remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Vérifier les directives de compilation
            Dim cValidApp As Base.AssignedUnit.ReadyState = cPreInit.IsValidApplication(Me.Resources)
            ' If the application check fails, this returns before the folder is emptied and before
            ' the user parameters are saved, so userParameters stays Nothing.
            If cValidApp.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return cValidApp
            End If

            ' The folder is emptied before the common tasks run and before Init copies the
            ' exercise files into the working folder.
            Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Code commun
            cPreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources)

            ' Code commun
            Me.userParameters = cPreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' code pour traitement commune
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Initialisations spécifiques à l'AU
    ''' </summary>
    ''' <remarks>
    ''' Changer le Path source et destination des fichiers à copier,
    ''' Initialiser les fichiers et dossiers de travail,
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As Base.Component.FileInfos

        Try
            Dim colFolderInfos As New Base.Component.FolderInfos
            colFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            colFolderInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Both exercise files are copied, but only the first destination file is opened below.
            objFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            colFolderInfos.FileInfosList.Add(objFileInfos)
            objFileInfos = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            colFolderInfos.FileInfosList.Add(objFileInfos)

            Base.Component.FileSystem.FileCopy(colFolderInfos)

            ' The path must match the one PreTest passes to GetDocument, so both build it from
            ' File_DestinationName_1.
            Me.document = cApplication.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the document makes it the ActiveWindow and ActiveDocument that
            ' InitComplete changes.
            Me.document.Activate()

            ' Code commun
            cInit.ManageInitialView(Me.Paths)
            ' Runs after the document is open and uses the parameters saved in PreInit.
            cInit.SaveParamDocument(Me.userParameters)
            cInit.FinalTasks(Me.Resources, Me.Paths)

        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            objFileInfos = Nothing
        End Try

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' code pour traitement commune
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' These settings apply to whatever window and document are active, which is the one
            ' activated in Init.
            cApplication.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            cApplication.Application.ActiveDocument.ShowSpellingErrors = False
            cApplication.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' code pour traitement commune
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Actions à effectuer avant la vérification du résultat
    ''' </summary>
    ''' <remarks>Affichage des caractères spéciaux, Vérification de la présence des signets ...</remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Each check returns the first state that is not True, so later checks run only once
            ' the earlier ones have passed. The document must be found before its content, view or
            ' bookmarks are checked.
            Dim curReadyState As Base.AssignedUnit.ReadyState
            ' Préparer l'environnement et vérifications préliminaires
            curReadyState = cPretest.CommonTasks(Me.Resources)
            If curReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return curReadyState
            End If

            ' Activer l'application
            cApplication.Activate()

            'verifie que le document est ouvert et l'active
            curReadyState = cPretest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If curReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return curReadyState
            End If
            'verifie si le document et vide ==>false sinon true
            curReadyState = cPretest.IsDocumentActive(Me.Resources, Me.document)
            If curReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return curReadyState
            End If

            'verifie la vue inportante
            curReadyState = cPretest.ViewIncorrect(Me.Resources)
            If curReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return curReadyState
            End If

            ' Vérifier la présence de signets
            curReadyState = cPretest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01", "s02"})
            If curReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return curReadyState
            End If

        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' code pour traitement commune
        Return MyBase.PreTest
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Permet de fermer tous les fichiers ouverts, y compris les fichiers de l'AU
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim currentReadyState As Base.AssignedUnit.ReadyState
            ' code commun
            currentReadyState = cTestComplete.CommonTasks(Me.Resources)

            ' A state that is not True ends the phase here, without restoring any parameters. Only
            ' a False state also closes the files in the working folders first. If that closing
            ' fails, its own state is returned instead.
            If currentReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If currentReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateCloseAllFile As Base.AssignedUnit.ReadyState
                    readyStateCloseAllFile = cTestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If readyStateCloseAllFile.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' trace me (ne pas modifier le texte)
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateCloseAllFile
                    End If
                End If
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' Restore user's parameters
            cTestComplete.RestoreParamDocument(Me.userParameters)

            ' Fermer Word
            cTestComplete.CloseWorkingFile(Me.Resources, 1)

            ' ' Fermer les documents suplémentaires
            currentReadyState = cTestComplete.CloseOtherFiles(Me.Resources)

            ' If other files cannot be closed, this returns before RestoreUserParameters, so the
            ' user's parameters are not restored.
            If currentReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If
            ' User parameters are restored only after the other documents are closed.
            cTestComplete.RestoreUserParameters(Me.userParameters)
            '  Fermer tous les fichiers contenu dans les dossiers mediaplus
            currentReadyState = cTestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            If currentReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If
            currentReadyState = cTestComplete.FinalTasks(Me.Resources)

            If currentReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' trace me (ne pas modifier le texte)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' code pour traitement commune
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Fonction qui vérifie si une image insérer dans word est little picture  
    ''' </summary>
    Private Function isJALRALORPicture(ByVal shape As Microsoft.Office.Interop.Word.Shape) As Boolean

        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORPicture")

        Dim res As Boolean

        Try
            res = False

            ' The current size must be saved before ScaleWidth and ScaleHeight change it,
            ' otherwise it cannot be restored.
            Dim pHeight As Single
            Dim pWidth As Single
            pHeight = shape.Height
            pWidth = shape.Width
            'redimensionne l'image
            shape.ScaleWidth(1, MsoTriState.msoTrue)
            shape.ScaleHeight(1, MsoTriState.msoTrue)

            Try
                ' Both sizes are rounded to one decimal before comparing, so a PictureWidth of
                ' 181.47 becomes 181.5 and matches, while 181.44 becomes 181.4 and does not. "And"
                ' evaluates both sides, so both crop sizes are always read.
                If Math.Round(shape.PictureFormat.Crop.PictureWidth, 1) = 181.5 And Math.Round(shape.PictureFormat.Crop.PictureHeight, 1) = 234 Then
                    res = True
                End If
            Catch ex As ArgumentException
                res = False
            End Try

            ' Puts back the size saved before scaling, so that checking a picture leaves the
            ' learner's document as it was.
            shape.Width = pWidth
            shape.Height = pHeight


        Catch ex As WindowsApplicationException
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " + Me.GetType.ToString, ex)
            newEx.ErrorNumber = Me.enuExceptionNumber.AU3x8607_isJALRALORPicture_Error
            Trace.TraceError("Error : " & newEx.ToString)
            ' trace me (ne pas modifier le texte)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw newEx

        End Try
        ' trace me (ne pas modifier le texte)
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture", res.ToString)
        Return res


    End Function

#End Region

End Class
