' Runs one Word working unit through the PreInit, Init, InitComplete, PreTest and TestComplete
' phases of AssignedUnitModel. PreInit checks the host application, empties a folder and saves the
' user's settings. Init copies a source file into the working folder and opens it in Word.
' InitComplete positions the selection and records a paragraph count, PreTest checks the document
' against it, and TestComplete restores settings, closes files and quits. The phases share the
' userParameters, document and documentManager fields, so each phase relies on the earlier ones
' having succeeded.
#Region "Imports"

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports Microsoft.Office.Interop.Word
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component


#End Region

#Region "Class AU3x8213"

Friend Class AU3x8213
    Inherits AssignedUnitModel

#Region "Instances"

    ''' <summary>
    ''' Set by PreInit from SaveUserParameters. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to RestoreParamDocument and RestoreUserParameters. It stays Nothing
    ''' if PreInit returns early or throws.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete writes ParagraphsCount into it, and PreTest hands
    ''' the same object to IsNumberparagraphOK, so InitComplete must run before PreTest for that
    ''' count to be set.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. InitComplete reads
    ''' document.Paragraphs.Count without a check, so running it before a successful Init fails and
    ''' is reported as AU3x8213_InitComplete_Error.
    ''' </summary>
    Private document As Document = Nothing


#End Region

#Region "Contructor"

    ''' <summary>
    ''' Guid is a structure, so Return Nothing yields its default value rather than a null
    ''' reference.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Typed view over the inherited pioPaths through DirectCast. If pioPaths holds any other type,
    ''' the getter throws InvalidCastException.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "AssignedUnit Model Methods"

    ''' <summary>
    ''' Bloc de gestion des erreurs [Not Customizable]
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's catch-all puts its own value into ErrorNumber, so a logged exception tells
        ''' which phase failed.
        ''' </summary>
        AU3x8213_PreInit_Error = 74521444
        AU3x8213_Init_Error = 74521445
        AU3x8213_InitComplete_Error = 74521446
        AU3x8213_PreTest_Error = 74521447
        AU3x8213_Test_Error = 74521448
        AU3x8213_TestComplete_Error = 74521449
    End Enum

#End Region

#Region "Pre-Init"

    Public Overrides Function PreInit() As ReadyState

        ' Every exit path of each phase calls FinTrace before leaving (early returns, both catch
        ' blocks and the normal end), so each DebutTrace has a matching FinTrace.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' On vérifie si l'application hôte est valide
            Dim result = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok result is returned as is. The folder emptying, the common tasks and the
            ' saving of user parameters are skipped, and base PreInit is not called.
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' Vidage du répertoire des fichiers 3x
            PluginComponent.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' Taches préliminaires effectuées dans les PreInit de toutes les UT de travail
            Dim appName = Resources.ApplicationProcessName
            Dim resourcesManager = Resources
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appName, resourcesManager, au101)

            ' Sauvegarde des paramètres de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown with Throw, which keeps its stack trace
            ' and the ErrorNumber set by the code that raised it.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit error number, logged through
            ' Trace.TraceError, and then thrown.
            Dim wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8213_PreInit_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Base PreInit is reached only after all steps above succeed, and its ReadyState becomes
        ' the result.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fileInformation As PluginComponent.FileInfos

        Try

            Dim folderInformation = New PluginComponent.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Resources)
            }

            fileInformation = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInformation.FileInfosList.Add(fileInformation)

            PluginComponent.FileSystem.FileCopy(folderInformation)

            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' In Word interop, Application.Selection follows the active document, so activating
            ' this document lets the GoTo in InitComplete act on it.
            document.Activate()

            ' Gestion d'affichage suivant options d'affichage + mode * Du Masquage
            My.Component.Init.ManageInitialView(Paths)

            ' Sauvegarde des paramètres de l'utilisateur
            My.Component.Init.SaveParamDocument(userParameters)

            ' Sauvegarde des galeries
            My.Component.Init.CreateBackupGalleries(Resources, Paths)

            ' Tâches finales effectuées dans les Init de toutes les UT de travail 
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8213_Init_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wex
        Finally
            ' Clears only the local reference on every exit; the copied file and the open document
            ' are untouched.
            fileInformation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function


#End Region

#Region "Init complete"

    Public Overrides Function InitComplete() As ReadyState

        Dim assistant As New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            assistant.PageScroll(2)

            ' Moves the selection to bookmark t01, with the other optional GoTo arguments omitted.
            ' If the bookmark is missing, the Word error is wrapped as
            ' AU3x8213_InitComplete_Error. PreTest later requires t01 along with e01 and s01.
            My.Component.ApplicationManager.Application.Selection.GoTo(WdGoToItem.wdGoToBookmark, , , "t01")
            ' Stores the paragraph count of the freshly opened document in documentManager for
            ' IsNumberparagraphOK to use in PreTest.
            documentManager.ParagraphsCount = document.Paragraphs.Count

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text matches Init's, so only ErrorNumber separates an InitComplete
            ' failure from an Init failure.
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8213_InitComplete_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


#End Region

#Region "Pre-test"

    Public Overrides Function PreTest() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' The checks below run in a fixed order, and the first non-Ok result is returned at
            ' once. For example, a missing bookmark stops PreTest before the paragraph check, and
            ' base PreTest is not called.
            Dim result = My.Component.PreTest.CommonTasks(Resources, False)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            My.Component.ApplicationManager.Activate()

            ' Looks up the document again from the same working-file path that Init opened.
            result = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsDocumentActive(Resources, document)
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.ViewIncorrect(Resources)
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' All three bookmark names are passed together. e01, s01 and t01 are literal names
            ' that must exist in the working file.
            result = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01", "t01"})
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Receives the documentManager whose ParagraphsCount was set in InitComplete.
            result = My.Component.PreTest.IsNumberparagraphOK(Resources, document, documentManager)
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

        Catch wex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8213_PreTest_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim result = My.Component.TestComplete.CommonTasks(Resources, False)

            ' When CommonTasks is not Ok, only the None state still closes every file in the
            ' working folder and in Paths(Resources, False). Any other non-Ok state returns
            ' without that cleanup, and base TestComplete is never reached.
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim resultfichires = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If (resultfichires.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return resultfichires
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Restauration des paramètres du document corrigé, 
            ' actif, fermeture du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Document parameters are restored before the working file is closed, then the
            ' remaining files are closed.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' Fermeture des autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Restauration des paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' On the normal path, the folder cleanup runs after the user parameters have been
            ' restored.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If (result.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Quitter l'application 
            My.Component.ApplicationManager.QuitApplication()

            ' Runs after QuitApplication, so gallery restoration happens once the Word application
            ' has been told to quit.
            My.Component.TestComplete.RestoreGallery(Resources, Paths)

            ' Tâches finales effectuées dans les Testcomplete de toutes les UT de travail
            result = My.Component.TestComplete.FinalTasks(Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If


        Catch wex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU3x8213_TestComplete_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class


#End Region
