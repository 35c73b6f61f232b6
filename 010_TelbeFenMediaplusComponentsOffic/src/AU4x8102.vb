' Runs one Excel exercise through the base model's phases. PreInit checks the application and
' saves the user's settings, and Init copies a source workbook into the working folder and opens
' it maximized. InitComplete shows the Office Clipboard command bar. PreTest runs shared checks,
' Test scores 0 while that bar is still visible and 100 once it is hidden, and TestComplete closes
' workbooks and restores the saved settings. The userParameters field carries state across phases,
' so PreInit must run before TestComplete restores it. Every phase traces its entry and each exit,
' rethrows WindowsApplicationException unchanged and wraps any other exception with that phase's
' error number.
Imports System.Runtime.InteropServices
Imports System.Reflection

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.CatchException
Imports System.Web

Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x8102
    Inherits AssignedUnitModel

#Region "Enumerations"

#Region "enuExceptionNumber"

    ''' <summary>
    ''' One error number per phase, in consecutive values, set on the WindowsApplicationException
    ''' that a phase throws when it wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8102_PreInit_Error = &H3D856BA
        AU4x8102_Init_Error = &H3D856BB
        AU4x8102_InitComplete_Error = &H3D856BC
        AU4x8102_PreTest_Error = &H3D856BD
        AU4x8102_Test_Error = &H3D856BE
        AU4x8102_TestComplete_Error = &H3D856BF
    End Enum

#End Region

#End Region


#Region "Methods"

#Region "Methods AssignedUnit"
#Region "Get version"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get

    End Property
#End Region

#Region "PreInit"
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace first, so each DebutTrace entry gets a closing
        ' trace, including early returns and rethrows.
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérifie si l'application est démarrée...
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops PreInit before the shared tasks run and before user
            ' parameters are saved, so userParameters stays unset for this instance.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                FinTrace(Me.GetType.ToString, "PreInit")
                Return result

            End If

            'Tâches qui sont les mêmes pour toutes les unités d'exécution
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'Conserve les paramètres utilisateurs pour les restaurer à la sortie du module
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception and its stack trace, so an error already
            ' numbered by shared code is not wrapped a second time.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the class name in the message and the original
            ' as inner exception, then numbered, logged to Trace and thrown; the other phases
            ' follow the same pattern with their own number.
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_PreInit_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinApplicationException

        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check returned Ok and the shared tasks and save did
        ' not throw; the final state comes from the base model.
        Return MyBase.PreInit

    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can reach it on both the success and the
        ' failure path.
        Dim tmpFileInfo As FileInfos

        Try
            'copy des fichiers base qui sont dans le répertoire BACKOFFICE
            Dim srcEndDst As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' Copy du fichier source dans un fichier destination (copie de fichier unique)
            tmpFileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only this one source/destination pair, both names read from resources, is queued, so
            ' FileCopy receives the folder pair with a single file entry.
            srcEndDst.FileInfosList.Add(tmpFileInfo)

            ' The copy must finish before the open below, which loads the workbook by its
            ' destination name from the working path.
            FileSystem.FileCopy(srcEndDst)

            'Ouverture du fichier de travail
            Dim fic As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks().Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            fic.Activate()

            If Not (fic Is Nothing) Then
                ' Maximizes whichever Excel window is active, which after the Activate call above
                ' belongs to the opened workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches qui se font à la fin de l'init
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            'Gestion des exceptions
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_Init_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw WinApplicationException

        Finally

            ' Releases the reference whether Init succeeded or threw.
            tmpFileInfo = Nothing

        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Shows the Office Clipboard command bar; Test grades on this same bar and gives full
            ' marks only once it is no longer visible.
            My.Component.ApplicationManager.Application.CommandBars.Item("Office Clipboard").Visible = True

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            'Gestion des exceptions
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_InitComplete_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinApplicationException

        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#Region "PreTest"
    Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Tâches qui sont les mêmes pour toutes les unités d'exécution
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its non-Ok state at once, so the Activate call and the later
            ' checks are skipped after the first failure.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Brings Excel forward only after the shared tasks return Ok, and before the edit-mode
            ' and hidden-workbook checks.
            My.Component.ApplicationManager.Activate()

            'Vérifie que le document est en mode création
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, "")
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            'Gestion des exceptions
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_PreTest_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinApplicationException

        Finally

        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all three checks returned Ok.
        Return MyBase.PreTest
    End Function
#End Region


#Region "Test"

    Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The caller's Result is replaced before anything else, so it holds a fresh object even
        ' when this method throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Scoring rests on this bar alone: visible gives a score of 0 with the
            ' Html_Response_SRF message, hidden gives 100 with the well-done message. Either way
            ' the returned state is Ok, and the grade travels back through result.
            If My.Component.ApplicationManager.Application.CommandBars.Item("Office Clipboard").Visible = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                ' The third argument tags which outcome the closing trace records, matching the
                ' "Ok" tag on the success path below.
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                result.Score = 100
                ' Récupération de la ressource qui s'affichera dans la cadre réponse à la fin de l'exercice
                result.Message = Resources.HtmlWellDone

            End If

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            'Gestion des exceptions
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_Test_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw WinApplicationException

        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region "TestComplete"
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Tâches qui sont les mêmes pour toutes les unités d'exécution
            Dim resultAU As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' Any non-Ok state ends the phase here and skips closing the working file, closing
            ' other workbooks and restoring user parameters.
            If resultAU.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing every file in the working and template
                ' folders; if that close fails, its own state is returned instead of None.
                If resultAU.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultAU
            End If

            'Vérifie que le document est en mode création
            resultAU = My.Component.PreTest.IsInEditMode(Resources)
            If resultAU.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultAU
            End If

            'OBLIGATOIRE pour ne pas avoir des pop-up qui apparaissent
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Ferme les autres classeurs ouverts et pas en mode caché
            resultAU = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Runs after the working file is closed; a non-Ok state here returns before user
            ' parameters are restored.
            If resultAU.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultAU
            End If

            'Restaure les paramètres utilisateurs antérieurement conservés
            My.Component.TestComplete.RestoreUserParameters(userParameters)

        Catch ex As WindowsApplicationException

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            'Gestion des exceptions
            Dim WinApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            WinApplicationException.ErrorNumber = enuExceptionNumber.AU4x8102_TestComplete_Error
            Trace.TraceError("Error : " & WinApplicationException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinApplicationException

        End Try

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' By this point the workbooks are closed and user parameters restored, so the base model's
        ' state is returned.
        Return MyBase.TestComplete
    End Function
#End Region

#End Region

#End Region

#Region "Properties"

#Region "Property Paths"
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the inherited pioPaths field typed as Component.Paths; CType throws
            ' InvalidCastException if the field holds an incompatible type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#End Region

#Region "Attributes"
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and passed to RestoreUserParameters in TestComplete;
    ''' it stays Nothing if PreInit returned before saving.
    ''' </summary>
    Private userParameters As Tools.UserParameters
#End Region

End Class
