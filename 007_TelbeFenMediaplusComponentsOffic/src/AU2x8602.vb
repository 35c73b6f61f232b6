Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint

Friend Class AU2x8602
    Inherits AssignedUnitModel
    ''' <summary>
    ''' There is one error number per phase, so a logged number shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x8602_preinit_error = 74532089
        AU2x8602_init_error = 74532090
        AU2x8602_initcomplete_error = 74532091
        AU2x8602_pretest_error = 74532092
        AU2x8602_test_error = 74532093
        AU2x8602_testcomplete_error = 74532094
    End Enum
    Private userParameters As UserParameters
    Private listPresentationBeforePoint As New List(Of String)
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing


    ''' <summary>
    ''' Nothing converts to Guid.Empty for this structure.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This casts the base pioPaths field, so a value of another type fails on read.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'On lance une trace pour le suivi du code

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        'Gestion des déclenchements d'erreur
        Try

            'On vérifie si l'application Office est installée
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Each non-ready state is returned at once, skipping the steps after it and the base
            ' PreInit.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return state
            End If

            'Check if there is a dialog box. If yes, we cancel the AssignedUnit
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return state
            End If

            'On effectue les tâches communes du PreInit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Backup and add the parameters we need for the A.U.
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'On effectue les tâches de fin du PreInit
            state = My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return state
            End If

            'Si on arrive ici, c'est que l'on est parvenu au bout du code et qu'il n'y a aucune erreur

        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException is rethrown unchanged and keeps its own error number.
            ' Any other exception is wrapped below with this phase's number.
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_preinit_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ex2
        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check returned Ready.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fInfos As Client.Plugin.Base.Component.FolderInfos
        Dim finfo As Client.Plugin.Base.Component.FileInfos

        'On lance une trace pour le suivi du code

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        'Gestion des déclenchements d'erreur
        Try

            'On effectue les tâhes communes de l'initialisation 
            Dim state As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            ' If the common tasks are not Ready, no files are copied and no presentation is
            ' created.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")

                Return state
            End If

            'File copying
            fInfos = New Client.Plugin.Base.Component.FolderInfos
            fInfos.SourceFolder = Paths.SourceFilePath
            fInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' Resources must define File_SourceName_1 to File_SourceName_7 and
            ' File_DestinationName_1 to File_DestinationName_7. All seven pairs are always added.
            For i As Integer = 1 To 7
                Dim fileSource As String = Resources.GetStringValue("File_SourceName_" & i)
                Dim fileDestination As String = Resources.GetStringValue("File_DestinationName_" & i)

                finfo = New Client.Plugin.Base.Component.FileInfos(fileSource, fileDestination)
                fInfos.FileInfosList.Add(finfo)
            Next

            FileSystem.FileCopy(fInfos, False)

            ' This list must be taken before Presentations.Add below. Taken later, it would hold
            ' the exercise's own blank presentation, and the count check in Test would no longer
            ' allow for it.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count
                ' Full names are encoded the same way as in Test and stored, so the two can be
                ' compared as strings.
                listPresentationBeforePoint.Add(Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Presentations.Item(i).FullName, Resources, "")))
            Next

            My.Component.ApplicationManager.Application.Activate()
            ' msoTrue opens the new presentation in a window, which lets InitComplete reach it
            ' through ActiveWindow.
            presentation = My.Component.ApplicationManager.Application.Presentations.Add(Microsoft.Office.Core.MsoTriState.msoTrue)

            ' The window is maximized only when a presentation was returned.
            If Not presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save and set parameters we need for the A.U.
            My.Component.Init.SaveParamPresentation(userParameters)

            'On effectue les tâches de fin de l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

            'Si on arrive ici, c'est que l'on est parvenu au bout du code et qu'il n'y a aucune erreur
        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_init_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw ex2
        Finally
            'On libère la mémoire
            fInfos = Nothing
            finfo = Nothing
        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim cl As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing

        'On lance une trace pour le suivi du code

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        'Gestion des déclenchements d'erreur
        Try

            ' The PpSlideLayout value is used as an index into CustomLayouts. ppLayoutTitle is 1,
            ' so this takes the first custom layout of the slide master.
            cl = My.Component.ApplicationManager.Application.ActiveWindow.Presentation.SlideMaster.CustomLayouts.Item(Microsoft.Office.Interop.PowerPoint.PpSlideLayout.ppLayoutTitle)
            ' This relies on the active window still showing the presentation added in Init. The
            ' slide is inserted at position 1.
            My.Component.ApplicationManager.Application.ActiveWindow.Presentation.Slides.AddSlide(1, cl)

            My.Component.InitComplete.testSave = False

            Dim at As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            ' A non-ready final state is returned in place of the base InitComplete result.
            If at.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Return at
            End If

            'Si on arrive ici, c'est que l'on est parvenu au bout du code et qu'il n'y a aucune erreur

        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_initcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ex2
        Finally
            'On libère la mémoire
            cl = Nothing
        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        'On lance une trace pour le suivi du code

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        'Gestion des déclenchements d'erreur
        Try

            'On effectue les tâhes communes du pré-test
            Dim state As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return state
            End If

            'Activate application
            My.Component.ApplicationManager.Activate(False)

            'On effectue les tâches de fin du pré-test
            state = My.Component.PreTest.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return state
            End If

            'Si on arrive ici, c'est que l'on est parvenu au bout du code et qu'il n'y a aucune erreur
        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_pretest_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ex2
        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState

        Dim listPresentation As New List(Of Microsoft.Office.Interop.PowerPoint.Presentation)
        Dim presentationFound As Boolean = False
        'On lance une trace pour le suivi du code
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result is set before the Try, so the caller never gets back its previous Result,
        ' even when an exception is thrown.
        result = New Result

        'Gestion des déclenchements d'erreur
        Try

            For i As Integer = 1 To My.Component.ApplicationManager.Application.Presentations.Count

                ' Only presentations that were not open at Init and have an empty Path, meaning
                ' never saved, are candidates. The path must be encoded the same way as in Init,
                ' or Contains never matches.
                If Not listPresentationBeforePoint.Contains(Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Presentations.Item(i).FullName, Resources, ""))) AndAlso My.Component.ApplicationManager.Application.Presentations.Item(i).Path = String.Empty Then
                    listPresentation.Add(My.Component.ApplicationManager.Application.Presentations.Item(i))
                End If

            Next

            ' The presentation added in Init is unsaved and was not open when the list was taken,
            ' so it always counts here. At least two new unsaved presentations are needed: that
            ' one plus the album the learner made. With one or none, the score is 0.
            If listPresentation.Count <= 1 Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This loop variable is a local that hides the field of the same name. The field set
            ' in Init is not changed here.
            For Each presentation As Microsoft.Office.Interop.PowerPoint.Presentation In listPresentation

                Try
                    ' Both sides of And are evaluated, so Slides(1).Shapes(2) is read even when
                    ' the name differs. A presentation with no first slide or no second shape
                    ' throws a COMException. The shape text is lowercased but Var_Shape2_Text is
                    ' not, so that resource must be stored in lowercase to ever match.
                    If presentation.Name.ToLower = Resources.GetStringValue("Var_Presentation_Name_Album").ToLower And presentation.Slides(1).Shapes(2).TextFrame2.TextRange.Text.ToLower.StartsWith(Resources.GetStringValue("Var_Shape2_Text")) Then
                        presentationFound = True
                        Exit For
                    End If

                Catch ex As System.Runtime.InteropServices.COMException
                    ' A COMException on one candidate marks it as not matching, and the loop goes
                    ' on to the next presentation.
                    presentationFound = False
                End Try

            Next

            ' A name match without a title match gives the same 0 score and message as having too
            ' few presentations.
            If Not presentationFound Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            ' 100 is given only when one candidate matched both the name and the shape text.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_test_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ex2
        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        'On lance une trace pour le suivi du code

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        'Gestion des déclenchements d'erreur
        Try

            'On effectue les tâhes communes du post-test
            Dim state As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' On NotApplicable, files in the user and template folders are still closed. On
                ' every non-ready result, only the application parameters are restored before
                ' returning; presentation parameters are not.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' A non-ready result here is returned after RestoreParamApplication runs.
                    Dim st As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If st.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        'On lance une trace pour le suivi du code
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return st
                    End If

                End If

                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return state
            End If

            ' Order matters here. Presentation parameters are restored first, then presentations
            ' absent from the Init list are closed, then other files. Application parameters are
            ' restored after that, and the folder files are closed last.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseNewFilesCreated(listPresentationBeforePoint, Paths.WorkingFolder(Resources))

            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                ' An early return here skips RestoreParamApplication and the closing of folder
                ' files.
                Return state
            End If
            

            My.Component.TestComplete.RestoreParamApplication(userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return state
            End If

            ' This is called only after all the closing steps above have returned Ready.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'On effectue les tâches de fin du post-test
            state = My.Component.TestComplete.FinalTasks(Resources,Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On lance une trace pour le suivi du code
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return state
            End If

            'Si on arrive ici, c'est que l'on est parvenu au bout du code et qu'il n'y a aucune erreur
        Catch ex As WindowsApplicationException
            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8602_testcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)

            'On lance une trace pour le suivi du code
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ex2
        Finally
            'On libère la mémoire
            presentation = Nothing

        End Try

        'On lance une trace pour le suivi du code
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function
#End Region

End Class
