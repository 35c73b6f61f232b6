' Sets up, grades and tears down one PowerPoint exercise in which the user must add a table to
' slide 2. The exercise file is copied to a working folder, opened and tagged, and later checked
' for a single untagged table with 4 rows and 3 columns. Each phase override runs its helper calls
' in a fixed order, returns the first ReadyState that is not Ok, and otherwise ends with the base
' result (Test returns its own Ok state). userParameters saved in PreInit is reused by Init and
' TestComplete, and the presentation opened in Init is read by InitComplete, PreTest and Test and
' is cleared when TestComplete ends, so the phases must run in that order. A
' WindowsApplicationException is rethrown as it is, while any other exception is wrapped with a
' phase-specific error number and logged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.FormWizard
Imports TelbeFen.Mediaplus.Client.Plugin.Base.UIAutomation
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Core.MsoTriState
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.PowerPoint.PpViewType
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Constants
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.Constants.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports Microsoft.Office.Interop.PowerPoint.PpWindowState

Friend Class AU2x6408
    Inherits AssignedUnitModel


    ''' <summary>
    ''' One code per phase, set as ErrorNumber only when an exception that is not already a
    ''' WindowsApplicationException is wrapped in that phase's Catch block.
    ''' </summary>
    Friend Enum enuExceptionNumber

        AU2x6408_PreInit_Error = 22492840
        AU2x6408_Init_Error = 22492841
        AU2x6408_InitComplete_Error = 22492842
        AU2x6408_PreTest_Error = 22492843
        AU2x6408_Test_Error = 22492844
        AU2x6408_TestComplete_Error = 22492845
    End Enum

#Region "Variables de classe"

    ''' <summary>
    ''' Filled in PreInit by SaveParamApplication and Nothing before that. Init passes it to
    ''' SaveParamPresentation and FinalTasks, and TestComplete passes it to every restore call, so
    ''' PreInit must have reached that step before those phases run.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the working copy opened in Init and stays Nothing until then. TestComplete sets it
    ''' back to Nothing in its Finally block, so only the phases between Init and TestComplete see
    ''' an open presentation.
    ''' </summary>
    Private presentation As Presentation = Nothing


#End Region
#Region " Propriétés communes "

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the pioPaths field held by the base class. DirectCast raises
    ''' InvalidCastException if pioPaths holds an object of another type, and it passes Nothing
    ''' through unchanged.
    ''' </summary>
    Protected Property Paths As Paths
        Get
            Return DirectCast(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region
#Region "Phase de Preinit"

    ''' ----------------------------------------------------------------------
    ''' <summary>
    '''     Cette fonction est appelée avant que l'interface soit disponible. 
    '''     Ceci permet donc de préparer un environnement pour
    '''     exécuter la simulation, de lancer un batch 'avant'.
    ''' </summary>
    ''' <returns>Une valeur de type ReadyState permettant de savoir si 
    '''     l'initialisation s'est bien déroulée. 
    ''' </returns>
    ''' ----------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
#If TRACE Then
        ' The trace calls are compiled only when TRACE is defined. Every exit path below,
        ' including early returns and rethrows, calls FinTrace so that each DebutTrace is paired
        ' with a closing call.
        tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
#End If

        Try
                Dim oRs As ReadyState

                ' The checks run in order and the first state that is not Ok is returned
                ' unchanged, so a failure here means the user parameters are never saved.
                oRs = My.Component.PreInit.isApplicationInstalled(Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
                    Return (oRs)
                End If

                ' The common tasks run before the application parameters are captured.
                ' userParameters is assigned before FinalTasks, so it is already set even when
                ' FinalTasks then returns a state that is not Ok.
                My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)
                Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

                oRs = My.Component.PreInit.FinalTasks(Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
                    Return oRs
                End If

        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
            ' A bare Throw keeps the original stack trace, so exceptions that already carry their
            ' own error number are not wrapped a second time.
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception. The PreInit code is attached and
            ' the whole chain is logged through Trace.TraceError before the new exception is
            ' thrown.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_PreInit_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
            Throw oEx
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
#End If
        ' This is reached only when every check returned Ok, and the phase then reports whatever
        ' the base PreInit returns.
        Return MyBase.PreInit

    End Function

#End Region
#Region "Phase d'Init"

    ''' ----------------------------------------------------------------------
    ''' <summary>
    '''     Cette fonction est appelée à l'ouverture de l'interface avant 
    '''     l'exécution de l'utilisateur. Ceci permet donc de
    '''     lancer des scripts d'ouverture de fichier, etc pour simuler 
    '''     l'état du logiciel lorsque la main est rendue à l'utilisateur.
    ''' </summary>
    ''' <returns>Une valeur de type ReadyState permettant de savoir si 
    '''     l'initialisation s'est bien déroulée. 
    ''' </returns>
    ''' ----------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
#If TRACE Then
        tracehelp.DebutTrace(Me.GetType.ToString, "Init")
#End If
        Dim oInfosDossiers As FolderInfos
        Dim oInfosFichier As FileInfos

        Try
                Dim oRs As ReadyState

                ' Only this first call can stop Init early. The steps after it report failure only
                ' by throwing.
                oRs = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "Init")
#End If
                    Return oRs
                End If


                ' Copie du fichier exercice dans le dossier de travail
                oInfosDossiers = New FolderInfos
                ' The exercise file is copied from the source folder to the per-resource working
                ' folder, so the user edits a copy and the source is left untouched.
                oInfosDossiers.SourceFolder = Me.Paths.SourceFilePath
                oInfosDossiers.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

                ' The resource key File_DestinationName_1 names the copied file. The same name is
                ' used to open it below and to locate it again in PreTest, so these must stay in
                ' step.
                oInfosFichier = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

                oInfosDossiers.FileInfosList.Add(oInfosFichier)
                FileSystem.FileCopy(oInfosDossiers, False)

                ' The application is activated before the file is opened, so that ActiveWindow on
                ' the following lines is expected to be the window of the newly opened
                ' presentation.
                My.Component.ApplicationManager.Application.Activate()

                ' Ouvrir le document et agrandir la fenêtre
                Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), msoFalse, msoFalse, msoTrue)
                ' Presentations.Open is called with ReadOnly false, Untitled false and WithWindow
                ' true, so the copy is editable and shown in a window. The window is maximised
                ' only when Open returned an object.
                If Not Me.presentation Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ppWindowMaximized


                'Pour chaque application modifier le param d'application avec le sauvegarde du param user
                My.Component.Init.SaveParamPresentation(Me.userParameters)

                ' Its return value is not inspected, so Init goes on to the base result whatever
                ' FinalTasks reports.
                My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.userParameters)


        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
#End If
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "Init")
#End If
            Throw oEx
        Finally
            ' The Finally block runs on every exit path. On the early return the two locals were
            ' never assigned and are already Nothing.
            oInfosDossiers = Nothing
            oInfosFichier = Nothing
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "Init")
#End If
        Return MyBase.Init

    End Function

#End Region
#Region "Phase d'InitComplete"

    ''' ----------------------------------------------------------------------
    ''' <summary>
    '''     Cette fonction est appelée juste après l'initialisation complète
    '''     de l'interface. C'est donc à ce niveau que l'on devra vérifier les paramétrages
    '''     de l'interface pour lever les eventuels verrous. 
    ''' <para>
    '''     Il ne faut donc plus faire une action de type Open, Close,
    '''     Initialisation, etc.
    ''' </para>
    ''' </summary>
    ''' <returns>Une valeur de type ReadyState permettant de savoir si 
    '''     l'initialisation s'est bien déroulée. 
    ''' </returns>
    ''' ----------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        ' Both helpers are created before the Try block so that the Finally block can release them
        ' on every path.
        Dim oTagDesignSM As Tag = New Tag
        Dim oCommon As Tools.Common = New Tools.Common
#If TRACE Then
        tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
#End If
        Try
                ' Needs the presentation opened in Init. If Init did not open it, Nothing is
                ' passed here.
                My.Component.InitComplete.CommonTasks(Me.presentation)
                'Selectionner le mode Normal et activer la diapo 2
                My.Component.InitComplete.ActiveSlide(ppViewNormal, 2, True)
                ' tagger les objets de la diapo 2
                My.Component.InitComplete.TagShapes(Me.presentation, 2, False)

                Dim oRs As ReadyState

                ' Tagger le masque
                oTagDesignSM.TagDesignSM(Me.presentation, 0)
                ' Looks up the master custom layout whose name matches the layout used by slide 2
                ' and tags it. Together with the tagging of the slide 2 shapes above, this marks
                ' the original objects, so Test can tell the table the user adds (untagged) from
                ' shapes that were already present.
                oTagDesignSM.TagSlideMasterLayout(oCommon.GetMasterCustomLayout(Me.presentation.Slides(2).CustomLayout.Name, Me.presentation, 1))

                'enregistrer
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

                ' Only this final call can end the phase early with a returned state. Errors in
                ' the tagging steps or in the save reach the Catch blocks.
                oRs = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
                    Return oRs
                End If


        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
            Throw oEx
        Finally
            oTagDesignSM = Nothing
            oCommon = Nothing
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End If
        Return MyBase.InitComplete
    End Function

#End Region
#Region "Phase de PreTest"

    ''' <summary>
    ''' Validates the environment before grading: common tasks, activation, finding the working copy
    ''' by File_DestinationName_1, checking that it is the active presentation, checking the tags,
    ''' checking the slides, and checking the master through NewShapeInMask. The first state that is
    ''' not Ok is returned, and none of the later checks run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
#If TRACE Then
        tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
#End If

        Try
                Dim oRs As ReadyState

                oRs = My.Component.PreTest.CommonTasks(Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                ' The result of the activation is not checked, so PreTest goes on to
                ' GetPresentation whatever it reports.
                My.Component.ApplicationManager.Activate(False)

                ' The file name comes from the same resource key used when copying and opening the
                ' file in Init.
                oRs = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 5)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, Me.presentation, 2, 0, 0)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If

                oRs = My.Component.PreTest.FinalTasks(Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
                    Return oRs
                End If


        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
            Throw oEx
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
#End If
        Return MyBase.PreTest

    End Function

#End Region
#Region "Phase Test"

    ''' <summary>
    ''' Grades slide 2 and always reports ReadyState Ok for a graded answer, whether it passes or
    ''' fails, so a wrong answer is a score of 0 and not an error. Only exceptions leave this method
    ''' in any other way.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oCommon As Tools.Common = New Tools.Common
        Dim listeGraph As List(Of Tools.Common.GraphResult) = Nothing
        Dim trouvéTableau As Boolean = False
        Dim index As Integer = 0
#If TRACE Then
        tracehelp.DebutTrace(Me.GetType.ToString, "Test")
#End If

        ' result is replaced before the Try block, so the caller gets a fresh Result even when an
        ' exception follows. On that path Score and Message are left at their defaults.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' The list holds one entry per table found on slide 2, including tagged ones, which is
            ' why each entry carries IsTag.
            listeGraph = oCommon.GetTableCount(Me.presentation, 2)


            ' Aucun tableau
            If listeGraph.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
#If TRACE Then
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)



                ' Plusieurs tableaux
            ElseIf listeGraph.Count > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
#If TRACE Then
                tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
#End If
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Else


                ' In this branch the list has exactly one entry, so the loop looks at that single
                ' table. It counts as the user's answer only when it is untagged.
                For Each grap As Tools.Common.GraphResult In listeGraph

                    If Not grap.IsTag Then

                        trouvéTableau = True
                        index = grap.indexShape

                        Exit For

                    End If
                Next


                ' The only table is a tagged original, which is treated like having no table at
                ' all and gives Html_Response_A.
                If Not trouvéTableau Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
#End If
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If


                'Presence de 4 lignes
                If Me.presentation.Slides(2).Shapes(index).Table.Rows.Count <> 4 Then
                    result.Score = 0
                    ' The #1 placeholder is replaced by the actual row count. For example, a 5 x 3
                    ' table gives Html_Response_C with "#1" replaced by "5".
                    result.Message = Me.Resources.GetStringValue("Html_Response_C").Replace("#1", Me.presentation.Slides(2).Shapes(index).Table.Rows.Count.ToString)
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
#End If
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                'Presence de 3 colonnes
                If Me.presentation.Slides(2).Shapes(index).Table.Columns.Count <> 3 Then
                    result.Score = 0
                    ' A 4 x 2 table passes the row check and gives Html_Response_D with "#1"
                    ' replaced by "2".
                    result.Message = Me.Resources.GetStringValue("Html_Response_D").Replace("#1", Me.presentation.Slides(2).Shapes(index).Table.Columns.Count.ToString)
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
#End If
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Full marks require exactly one untagged table on slide 2 with 4 rows and 3
                ' columns.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            End If

        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "Test")
#End If
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "Test")
#End If
            Throw oEx
        Finally
            oCommon = Nothing
            listeGraph = Nothing
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
#End If
        ' Unlike the other phases, this returns its own Ok state instead of the base result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region
#Region "Phase de TestComplete"

    ''' <summary>
    ''' Restores the user's settings and closes everything the exercise opened. On the normal path
    ''' the presentation parameters are restored, the working file is closed, other files are
    ''' closed, the application parameters are restored, the working and template folders are
    ''' emptied of open files, the application may quit, and the final tasks run.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
#If TRACE Then
        tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
#End If

        Try
                Dim oRs As ReadyState

                oRs = My.Component.TestComplete.CommonTasks(Me.Resources)

                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    ' On Not_Ok, files in the working and template folders are closed before the
                    ' application settings are restored. If that close fails, the settings are
                    ' restored and its state is returned. On this path the presentation
                    ' settings are never restored.
                    If oRs.ReadyState = ReadyState.EnuReadyState.None Then
                        Dim orsChild = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)  ' Utilisation de Component.TestComplete(comme dans Word) pour corriger le bug #5757
                        If orsChild.ReadyState <> ReadyState.EnuReadyState.Ok Then
                            ' The application parameters are restored before the state from the
                            ' folder close is returned, so the user's settings are put back even
                            ' when that close fails.
                            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
#If TRACE Then
                            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                            Return orsChild
                        End If
                    End If

                    ' Reached for any state from CommonTasks that is not Ok, with or without the
                    ' folder close above. The application parameters are restored, but the
                    ' presentation parameters and the working file are left as they are.
                    My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                    Return oRs
                End If

                ' The presentation parameters are restored while the working file is still open,
                ' before CloseWorkingFile closes it.
                My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                oRs = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                ' Returning here happens before the application parameters are restored in the
                ' next step.
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                    Return (oRs)
                End If


                'Restaurer les paramètres utilisateur de l'application
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                ' This runs after the application parameters are restored, so a failure here still
                ' leaves the user's settings in place.
                oRs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                    Return oRs
                End If

                'Quitter l'application que si pas de fenetre visible, note pour les tests 
                My.Component.TestComplete.QuitAppForHiddenPresentation()

                ' This is reached only after every close step returned Ok.
                oRs = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
                If oRs.ReadyState <> ReadyState.EnuReadyState.Ok Then
#If TRACE Then
                    tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
                    Return oRs
                End If


        Catch ex As WindowsApplicationException
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU2x6408_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
#If TRACE Then
            tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
            Throw oEx
        Finally
            ' This runs on every exit path, including early returns and exceptions, so after
            ' TestComplete the presentation is Nothing until Init opens it again.
            Me.presentation = Nothing
        End Try

#If TRACE Then
        tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End If
        Return MyBase.TestComplete
    End Function

#End Region

End Class
