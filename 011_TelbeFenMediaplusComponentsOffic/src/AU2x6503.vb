Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports Microsoft.Office.Core

''' <summary>
''' Grades one exercise: the learner must save a custom theme file whose colours and fonts match
''' fixed values, while the working presentation uses the expected template. The phases run in
''' the order PreInit, Init, InitComplete, PreTest, Test and TestComplete, and the presentation
''' and userParameters fields carry state between them.
''' </summary>
Friend Class AU2x6503
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per phase, numbered consecutively. Each phase's generic Catch assigns
    ''' its own number, while a WindowsApplicationException from a lower call passes through
    ''' with the number it already carries.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6503_PreInit_Error = 22492912
        AU2x6503_Init_Error = 22492913
        AU2x6503_InitComplete_Error = 22492914
        AU2x6503_PreTest_Error = 22492915
        AU2x6503_Test_Error = 22492916
        AU2x6503_TestComplete_Error = 22492917
        AU2x6503_Theme_Error = 22492918

    End Enum

#End Region

#Region "Overrides properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#End Region

#Region "Private fields"


    ''' <summary>
    ''' Filled in PreInit and later passed to Init and TestComplete, so PreInit must run before
    ''' either of them.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Recomputed from the resources in InitComplete, Test and TestComplete rather than carried
    ''' over between phases.
    ''' </summary>
    Private themeFile As String

    ' Objet Presentation
    Private presentation As Global.Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#End Region

#Region "Common properties"

    ''' <summary>
    ''' Shadows the base property with the module-specific type. The getter casts the base
    ''' pioPaths field and throws if that field holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region


#Region "Overrides methods"

    ''' <summary>
    ''' Function that allows you to perform the pre-initialization tasks of the class
    ''' </summary>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' Tests if the application is installed
            Dim enuReadyStateEnuResult As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Tests if the dialog box is open
            enuReadyStateEnuResult = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Tasks processes that are common to the class and other classes of the module
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Recovery of the user parameters
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            ' Performs the final pre-initialization tasks of the class
            enuReadyStateEnuResult = My.Component.PreInit.FinalTasks(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), enuException)
            ' Only exceptions that are not already WindowsApplicationException get this
            ' number. The original exception is kept as the inner cause.
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_PreInit_Error

            ' Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base PreInit runs only when every check above returned Ready, and each early
        ' return skips it. The other phases follow the same rule for their base calls.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialization of the class
    ''' </summary>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos

        Try
            ' Perform specific tasks
            Dim enuReadyStateEnuResult As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Copy part of the test
            ' Instance objects FolderInfos and FileInfos
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            ' Fill the common properties between the copy files
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Instance of files from resources
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file is copied. Another source and destination pair in the resources
            ' would need its own FileInfos entry.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' Copy all files to the corresponding resources
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos, False)

            ' Activates powerPoint application communication
            My.Component.ApplicationManager.Application.Activate()

            ' Call the controler to open the file work
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Open is called editable, under the file's own name and with a visible window.
            ' The window is maximized only when an object came back.
            If presentation IsNot Nothing Then

                ' Displays the application in maximized window

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Global.Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized

            End If

            ' Saves the application configuration
            My.Component.Init.SaveParamPresentation(userParameters)

            ' Finilizes the class
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), enuException)
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_Init_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        Finally

            objFolderInfos = Nothing
            objFileInfos = Nothing

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Function that allows you to perform the final initialization tasks of the class
    ''' </summary>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Tasks processes that are common to the class and other classes of the module
            My.Component.InitComplete.CommonTasks(presentation)

            ' Displays the first slide
            My.Component.InitComplete.ActiveSlide(Global.Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' The theme file is deleted before the learner starts. This way a file left by an
            ' earlier attempt cannot pass the existence check in Test, and only a file saved
            ' during this attempt counts.
            themeFile = Me.Paths.Themes(Me.Resources) & "\" & Me.Resources.GetStringValue("Var_ThemeFile")

            If System.IO.File.Exists(themeFile) Then

                ' Clearing the attributes first lets Delete remove a read-only file, which it
                ' would otherwise refuse with an exception.
                System.IO.File.SetAttributes(themeFile, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(themeFile)

            End If

            ' Launch save file to generate text slides
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' Finilizes the class
            Dim enuReadyStateEnuResult As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), enuException)
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_InitComplete_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Function that allows you to perform the pre-test tasks of the class
    ''' </summary>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The presentation is fetched before the active, tag and slide checks, which all
        ' receive it. Each check returns its own non-Ready state at once.
        Try
            ' Performs common pretest tasks of the class
            Dim enuReadyStateEnuResult As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Activate the powerPoint application
            My.Component.ApplicationManager.Activate(False)

            ' Get the work file in target ppt file
            enuReadyStateEnuResult = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Check the presentation is active
            enuReadyStateEnuResult = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Check if the tag "stamp slide" is place in the first slide
            enuReadyStateEnuResult = My.Component.PreTest.TagOk(Me.Resources, presentation)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Check the number of slides nd the total number of placeholder
            enuReadyStateEnuResult = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 5)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

            ' Performs the final pre-test tasks of the class
            enuReadyStateEnuResult = My.Component.PreTest.FinalTasks(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), enuException)
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_PreTest_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Function that tests the class
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Instancie objects Result
        Dim IsColorSchemeOk As Boolean = False
        ' Both flags start False. Theme leaves the font flag unwritten when the colours fail,
        ' so it stays False here.
        Dim IsThemeFontSchemeOk As Boolean = False
        ' Declared before the Try so the Finally block can reach it.
        Dim presentationTemp As Global.Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Instanciate the result object
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Try

            ' This must build the same path as InitComplete and TestComplete. If the three
            ' differ, Test reads a file that the other phases neither cleared beforehand nor
            ' remove afterwards.
            themeFile = Me.Paths.Themes(Me.Resources) & "\" & Me.Resources.GetStringValue("Var_ThemeFile")

            ' Check if there is the file's theme
            If Not System.IO.File.Exists(themeFile) Then

                ' instanciate response an error message
                result.Score = 0
                ' A wrong answer is a graded result, not a failure. Every failed check sets
                ' score 0 and a message, then returns Ready. The checks run in the order A, D,
                ' B, C, and only the first failure is reported.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test",
                        "Html_Response_A")

                ' Signals that the answer is false
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The template name is compared without regard to case. This check runs before the
            ' theme file is opened, so a learner who has the file but the wrong template gets
            ' response D. If presentation is Nothing, the member access throws and the phase
            ' fails with the Test error number.
            If presentation.TemplateName.ToLower <> Me.Resources.GetStringValue("Var_Template").ToLower Then

                ' instanciate response an error message
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test",
                "Html_Response_D")

                ' Signals that the answer is false
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Create new presentation
            presentationTemp = My.Component.ApplicationManager.Application.Presentations.Add(MsoTriState.msoFalse)

            ' Apply file theme
            presentationTemp.ApplyTheme(themeFile)

            ' The theme is read from a separate presentation opened without a window, with the
            ' saved file applied to it. The values checked therefore come from the file and
            ' not from the learner's working presentation.
            Theme(presentationTemp.SlideMaster.Theme, IsColorSchemeOk, IsThemeFontSchemeOk)

            ' Check if the theme colors properties is OK
            If Not IsColorSchemeOk Then

                ' Instanciate response an error message
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test",
                        "Html_Response_B")

                ' The temporary presentation is closed on this path before returning, as on
                ' the other two result paths.
                presentationTemp.Close()
                presentationTemp = Nothing

                ' Signals that the answer is false
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Check if the theme fonts properties is OK
            If Not IsThemeFontSchemeOk Then

                ' instanciate response an error message
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test",
                        "Html_Response_C")

                presentationTemp.Close()
                presentationTemp = Nothing
                ' Signals that the answer is false
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Closed before scoring so the temporary presentation does not stay open in the
            ' application.
            presentationTemp.Close()
            presentationTemp = Nothing

            ' success case all data are OK
            result.Score = 100
            ' Score 100 is reached only when every check above has passed.
            result.Message = Me.Resources.HtmlWellDone

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), enuException)
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_Test_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        Finally

            ' Closes the temporary presentation when no path above has closed it.
            If presentationTemp IsNot Nothing Then
                presentationTemp.Close()
            End If
            presentationTemp = Nothing

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Signals that the answer is ok
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Function that allows you to perform the final test tasks of the class
    ''' </summary>
    ''' <returns>ReadyState - The execution status of the function</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Performs common final test tasks of the class
            Dim enuReadyStateEnuResult As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' A Not_Ready result from the common tasks still closes the files in the
                ' working folders; any other non-Ready state skips that step. If closing
                ' fails, the user parameters are restored and its own state is returned.
                If enuReadyStateEnuResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' Tests the result of the function and ends the process if false
                    Dim enuReadyStateEnuResult1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    ' Test if the process is finished with error
                    If (enuReadyStateEnuResult1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        ' Return readystare possible not join maximum the process of Test
                        ' Trace the end for the class
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                        Return enuReadyStateEnuResult1

                    End If

                End If

                ' Restoration of user parameters
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                ' Trace the end for the class
                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                'Return readystare possible not join maximum the process of Test
                Return enuReadyStateEnuResult

            End If

            ' Removes the theme file the learner saved, so the next attempt starts without it,
            ' matching the deletion in InitComplete. This is skipped when the common tasks
            ' above returned early.
            themeFile = Me.Paths.Themes(Me.Resources) & "\" & Me.Resources.GetStringValue("Var_ThemeFile")

            If System.IO.File.Exists(themeFile) Then

                ' Same attribute reset as in InitComplete, so a read-only file can still be
                ' deleted.
                System.IO.File.SetAttributes(themeFile, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(themeFile)

            End If

            ' Restoration of user parameters
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            ' Close working file in target ppt file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            ' Close all the other files
            enuReadyStateEnuResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace the end for the class
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                'Return readystare possible not join maximum the process of Test
                Return enuReadyStateEnuResult

            End If

            ' Restoration of user parameters
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            ' Close all files in the working tree
            enuReadyStateEnuResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace the end for the class
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                'Return readystare possible not join maximum the process of Test
                Return enuReadyStateEnuResult

            End If

            ' Runs only after the working file, the other files and the files in the working
            ' folders are closed and the user parameters are restored. Any failure above
            ' returns before reaching it.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' Performs the final test tasks of the class
            enuReadyStateEnuResult = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)

            ' Tests the result of the function and ends the process if false
            If (enuReadyStateEnuResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Trace de Fin
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                ' Signals that the answer is false
                Return enuReadyStateEnuResult

            End If

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), enuException)
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_TestComplete_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        Finally

            ' close objects
            presentation = Nothing

        End Try

        ' Trace de Fin
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Compares the theme's twelve scheme colours and its major and minor font names with fixed
    ''' values. Each flag is written only on the path that reaches it. A colour mismatch exits
    ''' before any font is read, so isThemeFontSchemeOK keeps whatever the caller passed in.
    ''' Test starts both flags at False and checks colours first, so that case reports response
    ''' B.
    ''' </summary>
    Public Sub Theme(ByVal theme As Microsoft.Office.Core.OfficeTheme, ByRef isColorSchemeOK As Boolean, ByRef isThemeFontSchemeOK As Boolean)

        ' Twelve expected RGB values in scheme-index order, one per colour slot. The loop
        ' bound 0 To 11 depends on this count, and reordering the entries changes which slot
        ' each one is compared with.
        Dim enuColor() As Integer = {0, 16777215, 3160910, 13233915, 3056368,
                    5137573, 8424373, 7182531, 7640481, 2717121,
                    2039725, 3130623}

        ' Three expected major font names, one for each font language index 1 to 3 in order.
        ' The loop bound 0 To 2 depends on this length.
        Dim enuMajorFont() As String = {"Century Gothic", "", ""}
        ' Same layout as enuMajorFont, checked against the minor font of the theme.
        Dim enuMinorFont() As String = {"Century Gothic", "", ""}

        ' Trace de Debut
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Theme")

        Try

            ' Check if the theme colors properties is OK
            For intInc As Integer = 0 To 11

                ' The colour scheme index starts at 1, so array slot intInc maps to index
                ' intInc + 1. For example, enuColor(0) is compared with index 1 and
                ' enuColor(11) with index 12.
                Dim msoThemeColorSchemeIndex As MsoThemeColorSchemeIndex = CType(intInc + 1, MsoThemeColorSchemeIndex)

                ' The match is exact on the integer RGB value. The first differing slot ends
                ' the check, so later slots are not read.
                If theme.ThemeColorScheme.Colors(msoThemeColorSchemeIndex).RGB <> enuColor(intInc) Then

                    isColorSchemeOK = False

                    ' Trace de Fin
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme", "Couleurs Thème : false")

                    ' Return false
                    Exit Sub

                End If
            Next intInc

            ' Set only after all twelve colours match and before any font is read. A font
            ' mismatch therefore returns with this flag True and the font flag False.
            isColorSchemeOK = True

            ' Check if the theme fonts properties is OK
            For intInc As Integer = 0 To 2

                ' Array slot intInc maps to font language index intInc + 1, so slot 0 is
                ' compared with index 1 and slot 2 with index 3.
                Dim msoFontLanguageIndex As MsoFontLanguageIndex = CType(intInc + 1, MsoFontLanguageIndex)

                ' Names are compared with the string inequality operator and are not trimmed
                ' or converted here.
                If theme.ThemeFontScheme.MajorFont.Item(msoFontLanguageIndex).Name <> enuMajorFont(intInc) Then

                    isThemeFontSchemeOK = False

                    ' Trace de Fin
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme", "Polices Thème : false")

                    ' return false
                    Exit Sub

                End If

            Next intInc

            For intInc As Integer = 0 To 2

                Dim msoFontLanguageIndex As MsoFontLanguageIndex = CType(intInc + 1, MsoFontLanguageIndex)

                ' A minor font mismatch clears the same flag as a major one, so both cases
                ' report response C in Test.
                If theme.ThemeFontScheme.MinorFont.Item(msoFontLanguageIndex).Name <> enuMinorFont(intInc) Then

                    isThemeFontSchemeOK = False

                    ' Trace de Fin
                    Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme", "Polices Thème : false")

                    ' return false
                    Exit Sub

                End If

            Next intInc

            ' Reached only when all twelve colours and all six font names match.
            isThemeFontSchemeOK = True

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme", "Ok")

        Catch enuException As WindowsApplicationException

            ' Build a more specific message
            ' * Not applicable with a WindowsApplication - Exception *

            ' Trace.Trace the exception
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace.Write the error inside log file
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Display error message to the end-user
            ' * Not applicable with a WindowsApplicationException - Exception *

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme")

            ' Throw the exception at the upper level
            Throw

        Catch enuException As Exception

            ' Builds a more precise message
            Dim enuWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isMedianTheme de la classe Tools", enuException)
            ' Any exception other than WindowsApplicationException is wrapped with the Theme
            ' error number. A WindowsApplicationException is rethrown as is and keeps its own
            ' number.
            enuWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU2x6503_Theme_Error

            ' Trace.Trace the exception
            System.Diagnostics.Trace.TraceError("Error : " & enuWindowsApplicationException.ToString())

            ' Trace de Fin
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Theme")

            ' Throw the exception at the upper level
            Throw enuWindowsApplicationException

        End Try

    End Sub

#End Region
End Class
