' Runs one Word exercise unit through its lifecycle stages. PreInit checks the application,
' empties a folder, runs the shared tasks and saves the user's settings. Init copies a source file
' into the working folder, opens it in Word and records the document settings. InitComplete
' scrolls the active window, and PreTest runs a chain of checks that stops at the first non-Ok
' state. TestComplete restores the settings and closes the files. The userParameters and document
' fields carry state between stages, so PreInit must run before Init and TestComplete, and Init
' before PreTest; each stage is bracketed by start and end traces.
Imports System.Windows.Automation
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Partial Class AU3x8601
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Error numbers for the wrapped exceptions, one value per method, so a logged failure shows
    ''' which method raised it. The values are consecutive and must stay distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8601_PreInit_Error = 74521808
        AU3x8601_Init_Error = 74521809
        AU3x8601_InitComplete_Error = 74521810
        AU3x8601_PreTest_Error = 74521811
        AU3x8601_Test_Error = 74521812
        AU3x8601_TestComplete_Error = 74521813
        AU3x8601_isShapesOk601_Error = 74521814
    End Enum


    'Ajout Initialisation
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. PreTest passes it to the document, bookmark
    ''' and shape checks, so running PreTest before Init hands Nothing to each of them.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    'Methode de manipulation du dossier
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


#Region "GESTION DES METHODES STANDARDS"

#Region "PreInit"

    ''' <summary>
    ''' If the application check fails, PreInit returns that state unchanged and skips the purge,
    ''' the shared tasks and the parameter save. In that case userParameters stays unset for Init
    ''' and TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim auValid As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok stops here. The trace is closed before every early return so
            ' that each DebutTrace call is matched by one FinTrace call.
            If auValid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return auValid
            End If

            ' Purge du répertoire Source
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            ' Gestion des comportements Communes des AU
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Resources)


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type are rethrown with Throw, which keeps their stack and
            ' their error number. Only the trace is closed, and nothing is logged again.
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name as context and given PreInit's
            ' error number. It is written through Trace.TraceError and then thrown, so callers
            ' only ever see WindowsApplicationException.
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_PreInit_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exp
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded; the stage's final state is whatever the base
        ' class returns.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Declared outside Try so the Finally block can clear it on every exit path.
        Dim fileToCopy As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            ' Copie
            Dim folderToCopy As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, _
                                                             .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            ' The file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. The destination name is used again below and in PreTest to
            ' build the working file path, so all three places must name the same file.
            fileToCopy = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                  Me.Resources.GetStringValue("File_DestinationName_1"))
            folderToCopy.FileInfosList.Add(fileToCopy)
            ' The copy must finish before Documents.Open runs, because Open reads the copy in the
            ' working folder and never the source file.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderToCopy)

            'Ouverture du fichier de travail
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this document the focused one. InitComplete later reads the
            ' application's ActiveWindow instead of this document's own window, so it relies on
            ' this activation.
            Me.document.Activate()

            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarde des paramètres du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_Init_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exp
        Finally
            ' Finally runs on success and on both catch paths, so the reference is cleared before
            ' the trace at the end or the rethrow.
            fileToCopy = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            ' The window comes from the application rather than from the document field. Another
            ' document taking focus after Init would therefore be scrolled instead of the working
            ' copy.
            Dim monitoringWindow As Microsoft.Office.Interop.Word.Window = My.Component.ApplicationManager.Application.ActiveWindow

            'Fait dafiler le doc d'un cran pour prendre en compte les styles qui chargent apres l'init 
            monitoringWindow.SmallScroll(9)

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_InitComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exp
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' The checks run in a fixed order: common tasks, application activation, document lookup,
    ''' active document, view, bookmark, then shapes. The first non-Ok state is returned at once, so
    ''' the later checks only see a document already found and active.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim au As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If

            'ACTIVATION APPLICATION
            My.Component.ApplicationManager.Activate()

            'GET DOCUMENT
            au = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetDocument gets the same working path that Init opened, built from the resource
            ' destination name together with the document field.
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If

            'VERIFICATION VUE DOCUMENT INCORRECT
            au = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If

            'VERIFICATION VUE DOCUMENT
            au = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If

            'VERIFICATION SI SIGNET EXISTE
            au = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01"})
            ' The check is given a one-element array, so only the bookmark named e01 is required
            ' here.
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If
            'VERIFICATION SHAPES

            au = Me.isShapesOk601(Me.document)
            ' The shape check's state is handled like the shared checks: anything other than Ok
            ' ends PreTest before the base class is called.
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return au
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_PreTest_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exp
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Once CommonTasks returns Ok, TestComplete restores the document settings, closes the working
    ''' file and other files, restores the user settings, closes the files in the folders and runs
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            Dim au As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state triggers the extra cleanup. Other non-Ok states are returned
                ' with no file closing. For example, None with a cleanup result of Ok returns
                ' None; None with a failed cleanup returns the cleanup's state.
                If au.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim auAnnule As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If auAnnule.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return auAnnule
                    End If
                End If
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' The common-task state is returned without restoring the document or user
                ' settings saved in PreInit and Init.
                Return au
            End If

            'On restaure les parametres du document précedent
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'ON FERME LE FICHIER DE TRAVAIL
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermeture de tous les fichiers ouverts
            au = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The results of RestoreParamDocument and CloseWorkingFile are not checked; the
            ' sequence can only stop from CloseOtherFiles onward. If this step fails, the user
            ' settings are not restored.
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return au
            End If

            'On restaure les parametres utilisateur 
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'SI FICHIER OUVERT
            au = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' This step runs the same folder cleanup used on the None path above, here after the
            ' user settings have been restored.
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return au
            End If

            'APPEL DE TACHE FINALE
            au = My.Component.TestComplete.FinalTasks(Me.Resources)
            If au.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return au
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exp As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exp.ErrorNumber = enuExceptionNumber.AU3x8601_TestComplete_Error
            Trace.TraceError("Error : " & exp.ToString)
            TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exp
        End Try
        TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base class result is reached only when the final tasks also return Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region


End Class
