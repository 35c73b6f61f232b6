' Drives one PowerPoint exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each overridden from AssignedUnitModel. PreInit checks PowerPoint and saves the
' user's application settings. Init copies the exercise file into the working folder and opens it,
' and InitComplete records the moment the exercise starts. Test scores the attempt by whether the
' working file was written after that moment, and TestComplete confirms the exit, restores
' settings and closes files. The phases share userParameters, dateInit and presentation, so they
' must run in order, and each returns the first non-Ok ReadyState it gets from a helper.
Imports System.ComponentModel
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.UI
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component


Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Friend Class AU2x6108

    Inherits AssignedUnitModel
    ''' <summary>
    ''' Set by SaveParamApplication in PreInit, passed to SaveParamPresentation and FinalTasks in
    ''' Init, and read by the Restore methods in TestComplete, so PreInit must run before either of
    ''' those phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Start of the exercise, set in InitComplete and used by Test as the baseline. If InitComplete
    ''' has not run it keeps the default Date value (year 1), so any file time is later.
    ''' </summary>
    Private dateInit As Date
    '        presentation fichier mediaplus
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region "Enumérations"


    'Déclaration des numéros d'erreurs lèvée par ce module
    Friend Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One number per phase, stored in ErrorNumber when that phase wraps an unexpected
        ''' exception.
        ''' </summary>
        AU2x6108_PreInit_Error = 22492446       '0x1578E9E
        AU2x6108_Init_Error = 22492447          '0x1578E9F
        AU2x6108_InitComplete_Error = 22492448  '0x1578EA0
        AU2x6108_PreTest_Error = 22492449       '0x1578EA1
        AU2x6108_Test_Error = 22492450          '0x1578EA2
        AU2x6108_TestComplete_Error = 22492451  '0x1578EA3
    End Enum
#End Region

#Region "méthodes "

    ''' <summary>
    ''' Déclaration de l'identifiant de l'UA
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member and reads and writes MyBase.pioPaths directly. Paths(Resources) is
    ''' used below as the destination folder and as the folder argument when closing files.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' PréInit : Tâches obligatoires 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each phase opens a trace here and calls FinTrace before every Return and Throw, so
        ' traces stay paired.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim readystate As AssignedUnit.ReadyState
            'tâches spécifiques de l'application
            readystate = My.Component.PreInit.isApplicationInstalled(MyBase.Resources)
            ' Checks run in a fixed order: the application is installed, then no dialog box is
            ' open, then the common tasks. The first non-Ok state is returned and the rest are
            ' skipped.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

            'tâches spécifiques de l'office
            readystate = My.Component.PreInit.IsDialogBoxClosed(MyBase.Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

            'code du module 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, MyBase.Resources, Paths)
            ' userParameters is captured only after the non-Ok checks above have passed.
            userParameters = My.Component.PreInit.SaveParamApplication(MyBase.Resources)
            readystate = My.Component.PreInit.FinalTasks(Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readystate
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_PreInit_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check returned Ok; the base class gives the final state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside Try so the Finally block can clear them on every exit.
        Dim fisFiles As Client.Plugin.Base.Component.FolderInfos
        Dim fifile As Client.Plugin.Base.Component.FileInfos
        Try

            Dim Readystate As AssignedUnit.ReadyState
            'Tâches spécifiques de l'application 
            Readystate = My.Component.Init.CommonTasks(MyBase.Resources, Paths)
            If Readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return Readystate
            End If
            ' Copies a single pair of files from the source folder to the folder from
            ' Paths(Resources).
            fisFiles = New Client.Plugin.Base.Component.FolderInfos
            fisFiles.SourceFolder = Paths.SourceFilePath
            fisFiles.DestinationFolder = Paths(MyBase.Resources)

            ' File_DestinationName_1 is also the name later opened here and checked for its date
            ' in Test, so the three uses must stay the same key.
            fifile = New Client.Plugin.Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            fisFiles.FileInfosList.Add(fifile)

            '(Close : True pour clsoe la présentation avnat la copie du fichier sinon impossible de modifier la propriété Hidden.)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fisFiles, False)

            'Activer le Powerpoint s'il est minimisé
            My.Component.ApplicationManager.Application.Activate()
            ' ouvrir la prensetation
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' Maximizes only when Open returned a presentation. The Open call passes ReadOnly
            ' false, Untitled false and WithWindow true.
            If Not IsNothing(presentation) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized

            'Remarque : Sauvegarde l'original du fichier avant modification et fermeture de fichier 

            My.Component.Init.SaveParamPresentation(userParameters)

            ' FinalTasks gives no state back; the method still ends with MyBase.Init.
            My.Component.Init.FinalTasks(MyBase.Resources, Paths, userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_Init_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newex
        Finally
            fisFiles = Nothing
            fifile = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The phase runs CommonTasks on the opened presentation and selects the starting slide. It
    ''' then resets testSave and records dateInit before FinalTasks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim readystate As AssignedUnit.ReadyState

            'Tâches spécifiques de l'application 
            My.Component.InitComplete.CommonTasks(presentation)

            'Tâches spécifiques Powerpoint

            My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 2, True)
            ' testSave is reset on every InitComplete, so a flag from an earlier run does not
            ' carry over.
            My.Component.InitComplete.testSave = False
            ' Recorded before FinalTasks, so dateInit is set even when FinalTasks returns a non-Ok
            ' state.
            dateInit = Now()

            readystate = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_InitComplete_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim readystate As AssignedUnit.ReadyState
            'tâches spécifiques de l'application
            readystate = My.Component.PreTest.CommonTasks(Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

            'tâches spécifiques de l'office
            My.Component.ApplicationManager.Activate(False)

            ' PowerPoint is activated without waiting for any ReadyState; only FinalTasks can
            ' still stop this phase.
            readystate = My.Component.PreTest.FinalTasks(Resources)
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readystate
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_PreTest_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced before Try, so the caller gets a fresh Result object even if the date
        ' lookup fails.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            Dim dateF As Date
            ' FileDateTime gives the last-write time of the working file. A missing file throws
            ' and is wrapped with AU2x6108_Test_Error.
            dateF = FileDateTime(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' An example: with dateInit at 10:00:00, a save at 10:04:12 gives score 100, but an
            ' untouched file, or one written exactly at 10:00:00, gives score 0 with
            ' Html_Response_A.
            If dateF <= dateInit Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed attempt still returns Ok: the outcome is carried in result, not in the
                ' ReadyState.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_Test_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test never calls MyBase.Test, unlike the other phases.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Fin de l'UA
    ''' msgbox : dialogBox avec icone 
    ''' Type d'affichage des messages style dialogBox 
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readystate As AssignedUnit.ReadyState

            'dialogue de confirmsation "Etes-vous sûr de vouloir quitter l'unité d'apprentissage?"
            readystate = My.Component.TestComplete.CommonTasks(Resources)

            ' Any non-Ok state from the confirmation dialog ends the phase here. None gets an
            ' extra close of the working folders before the application settings are restored.
            If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' ReadySuccessClose closes the files before restoring application settings. If
                ' that close fails, it restores them and returns its state. Presentation settings
                ' are not restored on this branch.
                If readystate.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'l'utilisateur a cliquer sur le oui
                    Dim readystateClose As AssignedUnit.ReadyState
                    ' Uses the same folder arguments as the Ok branch below.
                    readystateClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If readystateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readystateClose
                    End If
                End If

                ' l'utilisateur a click sur le non
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                ' Reached for None after a successful close and for any other non-Ok state. The
                ' caller gets the dialog's state, not Ok.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readystate
            Else
                ' On Ok the order is: restore presentation settings, close working file 1, then
                ' close other files. Next come restoring application settings, closing the folder
                ' files and quitting PowerPoint, then the final tasks.
                My.Component.TestComplete.RestoreParamPresentation(userParameters)
                My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

                ' If this fails, the method returns before the application settings are restored.
                readystate = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
                If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return readystate
                End If
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                readystate = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(MyBase.Resources), Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return readystate
                End If
                ' Runs only after both close steps returned Ok.
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                'Tâches spécifiques de l'application 
                readystate = My.Component.TestComplete.FinalTasks(MyBase.Resources, Paths)
                If readystate.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return readystate
                End If
            End If

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newex As Common.Exceptions.WindowsApplicationException
            newex = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x6108_TestComplete_Error
            Trace.TraceError("Error : " & newex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newex
        Finally
            ' Runs on every exit, including the early Returns above, so the presentation reference
            ' is always dropped when this phase ends.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only through the Ok branch when every close step and FinalTasks returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
