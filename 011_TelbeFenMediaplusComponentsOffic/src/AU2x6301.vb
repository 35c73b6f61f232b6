' Runs one PowerPoint exercise through the assigned-unit lifecycle. It copies a practice
' presentation into a working folder, opens and tags it, checks before grading that the tagged
' isosceles triangle on slide 1 is still intact, grades the user's selection, then closes files
' and restores the application. The overrides are expected in the order PreInit, Init,
' InitComplete, PreTest, Test, TestComplete, and they share state through fields: userParameters
' is captured in PreInit and restored in TestComplete, presentation is opened in Init and read by
' later phases, and tagShape is filled in PreTest and read by IsFormDeletedOrModified and Test.
' Each phase hands most of its work to the cp helper classes and returns the first ReadyState that
' is not Ok. Unexpected exceptions are wrapped in a WindowsApplicationException carrying a
' phase-specific number from enuExceptionNumber.
#Region "Namespaces"
Imports po = Microsoft.Office.Interop.PowerPoint
Imports oc = Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports pb = TelbeFen.Mediaplus.Client.Plugin.Base
Imports pi = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Windows.Forms
Imports cp = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports pc = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports at = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
#End Region

Friend Class AU2x6301
    Inherits AssignedUnitModel

#Region "Declaration"
    ''' <summary>
    ''' Variables 
    ''' </summary>
    Private userParameters As at.UserParameters
    ''' <summary>
    ''' Result of the tag scan on slide 1 made in PreTest. Test treats a ShapeLevel above zero as a
    ''' failure, and IsFormDeletedOrModified reads LessShape and ShapeIndex from it, so PreTest must
    ''' run before either of them.
    ''' </summary>
    Private tagShape As at.Tag.ShapeState
    ''' <summary>
    ''' Tag helper used by PreTest and IsFormDeletedOrModified. TestComplete sets it to Nothing only
    ''' after a fully successful run.
    ''' </summary>
    Private tag As New at.Tag
    ''' <summary>
    ''' Set in Init from the opened working copy and passed to the InitComplete, PreTest and Test
    ''' helpers. It is cleared only at the end of a successful TestComplete.
    ''' </summary>
    Private presentation As po.Presentation = Nothing

#End Region

#Region "Events"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Methodes"
    'Propriétés
    Protected Shadows Property Paths() As pc.Paths
        Get
            ' Reads the pioPaths field. Because the property Shadows the inherited Paths, only
            ' calls made through an AU2x6301 reference reach this accessor.
            Return pioPaths
        End Get
        Set
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Traitement sur le poste client avant l'initialisation  
    ''' </summary>
    Public Overrides Function PreInit() As pb.AssignedUnit.ReadyState
        ' The checks run in sequence and each returns a ReadyState: first the application must be
        ' installed, then its dialog boxes must be closed. The first check that is not Ok is
        ' returned at once, so CommonTasks and the parameter snapshot are skipped.
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim isAppInstalled As pb.AssignedUnit.ReadyState = cp.PreInit.isApplicationInstalled(Resources)
            If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return isAppInstalled
            End If

            isAppInstalled = cp.PreInit.IsDialogBoxClosed(Resources)
            If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return isAppInstalled
            End If

            ' userParameters stays Nothing until the snapshot below. It is the object Init saves
            ' presentation settings into and TestComplete restores from, so it has to be taken
            ' only after both checks pass.
            cp.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)
            'Sauvegarde des UserParameters de l'application avant de lancer la ressource
            userParameters = cp.PreInit.SaveParamApplication(Resources)
            'Comparaison des paramètres à la fin de la ressource et affichage d'un message si nécesaire
            isAppInstalled = cp.PreInit.FinalTasks(Resources)
            If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return isAppInstalled
            End If
        Catch ex As WindowsApplicationException
            ' Exceptions that are already of this type are rethrown unchanged, so their own
            ' ErrorNumber survives. Only other exceptions are wrapped below.
            at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps the cause as the inner exception, tags it with AU2x6301_PreInit_Error and logs
            ' it before throwing, so the caller sees one exception type per phase.
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_PreInit_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralor_ex
        End Try
        at.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok. The final ReadyState then comes from the base
        ' class.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Traitement sur le poste client pour initialiser l'UA ou le module
    ''' </summary>
    Public Overrides Function Init() As pb.AssignedUnit.ReadyState
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As pb.Component.FileInfos
        Dim folderInfos As pb.Component.FolderInfos
        Try
            ' CommonTasks must return Ok before any file is copied. Otherwise its ReadyState is
            ' returned, nothing is opened, and presentation keeps its earlier value.
            Dim readyState As pb.AssignedUnit.ReadyState = cp.Init.CommonTasks(Resources, Paths)
            If readyState.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            Else
                ' Describes one copy: the file named by File_SourceName_1 in Paths.SourceFilePath
                ' goes to the folder Paths(Resources) under the name File_DestinationName_1. The
                ' same name is opened below and used again by PreTest to find the presentation.
                folderInfos = New pb.Component.FolderInfos
                folderInfos.SourceFolder = Paths.SourceFilePath
                folderInfos.DestinationFolder = Paths(Resources)
                fileInfos = New pb.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                folderInfos.FileInfosList.Add(fileInfos)
                pb.Component.FileSystem.FileCopy(folderInfos, False)
                cp.ApplicationManager.Application.Activate()
                ' Opens the working copy with ReadOnly and Untitled set to false and WithWindow
                ' set to true. The presentation is therefore editable, keeps its file name and
                ' gets a window that can be maximized.
                presentation = cp.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), oc.MsoTriState.msoFalse, oc.MsoTriState.msoFalse, oc.MsoTriState.msoTrue)
                ' The window is maximized through ActiveWindow, which is touched only when Open
                ' returned a presentation.
                If Not presentation Is Nothing Then
                    cp.ApplicationManager.Application.ActiveWindow.WindowState = po.PpWindowState.ppWindowMaximized
                End If
                ' Presentation-level settings are saved into the userParameters object captured in
                ' PreInit. TestComplete later restores them with RestoreParamPresentation.
                cp.Init.SaveParamPresentation(userParameters)
                cp.Init.FinalTasks(Resources, Paths, userParameters)
            End If
        Catch ex As WindowsApplicationException
            at.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_Init_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralor_ex
        Finally
            ' The locals are cleared on every path, including after a thrown exception.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        at.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Traitement sur le poste client pour terminer l'initialisation de l'UA ou le module
    ''' </summary>
    Public Overrides Function InitComplete() As pb.AssignedUnit.ReadyState
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on the presentation opened in Init, then shows slide 1 in normal view and tags
            ' the shapes of slide 1 of the active presentation. PreTest and Test later look for
            ' the Var_TagTriangle tag on that slide, so these steps must come before them.
            cp.InitComplete.CommonTasks(presentation)
            cp.InitComplete.ActiveSlide(po.PpViewType.ppViewNormal, 1, True)
            cp.InitComplete.TagShapes(cp.ApplicationManager.Application.ActivePresentation, 1, False)
            'Enregistrer le fichier
            cp.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            ' The save runs before FinalTasks, so the tagged working copy is already written even
            ' if FinalTasks returns a state that is not Ok.
            Dim isAppInstalled As pb.AssignedUnit.ReadyState = cp.InitComplete.FinalTasks(Resources, Paths)
            If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return isAppInstalled
            End If
        Catch ex As WindowsApplicationException
            at.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                            Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_InitComplete_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralor_ex
        End Try
        at.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Traitement sur le poste client avant le lancement du test
    ''' </summary>
    Public Overrides Function PreTest() As pb.AssignedUnit.ReadyState
        Dim enuTypeForm As oc.MsoAutoShapeType
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As pb.AssignedUnit.ReadyState
            ' The gate checks run in this order: common tasks, finding the working presentation by
            ' File_DestinationName_1, checking that it is active, checking that its tags are in
            ' place, and a slide check with the argument 4. The first result that is not Ok is
            ' returned, and the later checks, including the shape scan, do not run.
            result = cp.PreTest.CommonTasks(Resources)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            cp.ApplicationManager.Activate(False)
            result = cp.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = cp.PreTest.IsPresentationActive(Resources, presentation)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = cp.PreTest.TagOk(Resources, presentation)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            result = cp.PreTest.SlidesOk(Resources, presentation, 4)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Récupére le niveau de tag de la forme ciblée
            tagShape = tag.CheckPresentationShape(cp.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue("Var_TagTriangle"), True)
            ' The target shape on slide 1 must still be an isosceles triangle.
            ' IsFormDeletedOrModified compares against this type, using the tagShape just read.
            enuTypeForm = oc.MsoAutoShapeType.msoShapeIsoscelesTriangle
            result = IsFormDeletedOrModified(Resources, presentation, 1, enuTypeForm)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' FinalTasks runs only after the shape check has passed. An Ok result here lets the
            ' base PreTest supply the final state.
            result = cp.PreTest.FinalTasks(Resources)
            If result.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_PreTest_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralor_ex
        Finally
            enuTypeForm = Nothing
        End Try
        at.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Traitement du test
    ''' </summary>
    Public Overrides Function Test(ByRef result As pi.AssignedUnit.Result) As pb.AssignedUnit.ReadyState
        Dim myTag As New at.Tag
        Dim common As at.Common
        Dim mySlideShowWindow As po.DocumentWindow = Nothing
        common = New at.Common
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The caller's result is replaced by a new object before any check, so contents from an
        ' earlier run are never carried into this one.
        result = New pi.AssignedUnit.Result()
        Try
            ' The checks run in order, and each failure sets Score to 0 with a message key but
            ' still returns Ok, because the grade travels in result and not in the ReadyState. A
            ' tagged shape whose ShapeLevel is above zero gives Html_Response_C.
            If tagShape.ShapeLevel > 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' If a slide show window is found for the presentation, the answer is rejected with
            ' Html_Response_A. Otherwise the first window of the presentation is the one whose
            ' selection is inspected.
            If Not common.getSlideShowWindowPresentation(presentation) Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                mySlideShowWindow = presentation.Windows(1)
            End If
            ' A selection that is not of shapes, such as nothing, text or slides, also gives
            ' Html_Response_A.
            If mySlideShowWindow.Selection.Type <> po.PpSelectionType.ppSelectionShapes Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Selecting two or more shapes gives Html_Response_B. For example, selecting the
            ' triangle plus one other shape fails here even though the triangle is part of the
            ' selection.
            If mySlideShowWindow.Selection.ShapeRange.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With exactly one shape selected, that shape must carry the Var_TagTriangle tag. An
            ' untagged shape gives Html_Response_A.
            If Not myTag.CheckTag(mySlideShowWindow.Selection.ShapeRange(1), Resources.GetStringValue("Var_TagTriangle")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Only one selected, tagged shape, with no slide show window and a ShapeLevel of zero
            ' or below, reaches a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_Test_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralor_ex
        Finally
            mySlideShowWindow = Nothing
        End Try
        at.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Traitement après le test sur le poste client
    ''' </summary>
    Public Overrides Function TestComplete() As pb.AssignedUnit.ReadyState
        at.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim isAppInstalled As pb.AssignedUnit.ReadyState = cp.TestComplete.CommonTasks(Resources)
            ' After a No state, the files in the working and template folders are closed
            ' first. A failed close restores the settings and returns at once. A successful
            ' close leads to Yes being returned below. Any other non-Yes state is returned
            ' unchanged after the application settings are restored.
            If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If isAppInstalled.ReadyState = pb.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = cp.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        cp.TestComplete.RestoreParamApplication(userParameters)
                        at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                cp.TestComplete.RestoreParamApplication(userParameters)
                at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return isAppInstalled
            Else
                ' On Ok, the presentation settings are restored and the working file is closed
                ' before CloseOtherFiles runs. If CloseOtherFiles fails, the method returns before
                ' the application settings are restored.
                cp.TestComplete.RestoreParamPresentation(userParameters)
                cp.TestComplete.CloseWorkingFile(Resources, 1)
                'Fermer tous les fichiers ouverts auparavant par l'utilisateur et reouvre le fichier de travail
                isAppInstalled = cp.TestComplete.CloseOtherFiles(Resources)
                If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return isAppInstalled
                End If
                ' Application settings are restored only after the other files have closed
                ' successfully, and before the files in the working and template folders are
                ' closed.
                cp.TestComplete.RestoreParamApplication(userParameters)

                isAppInstalled = cp.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return isAppInstalled
                End If

                ' The application is quit for the hidden presentation only after every file has
                ' been closed. FinalTasks then decides the returned state.
                cp.TestComplete.QuitAppForHiddenPresentation()
                '8 - Derniers traitements
                isAppInstalled = cp.TestComplete.FinalTasks(Resources, Paths)
                If isAppInstalled.ReadyState <> pb.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return isAppInstalled
                End If
            End If
        Catch ex As WindowsApplicationException
            at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_TestComplete_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralor_ex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'Libération des objets
        presentation = Nothing
        tag = Nothing
        tagShape = Nothing
        at.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
    ''' <summary>
    ''' Decides whether the tagged target shape on slide numSlide was removed, replaced by another
    ''' shape type, or duplicated, using the tagShape filled in PreTest just before. Any of these
    ''' cases returns ShowDialogAndStartAgain with a warning box, and otherwise the result is Ok.
    ''' </summary>
    Private Function IsFormDeletedOrModified(ByVal resourceManager As pb.V1.ResourceManager, ByVal presentation As po.Presentation, _
                                             ByVal numSlide As Integer, ByVal typeForm As oc.MsoAutoShapeType) As pb.AssignedUnit.ReadyState
        Dim messageBoxContent As New pb.V1.Forms.MessageBoxContent
        Dim isUpdate As Boolean = False
        at.Tracehelp.DebutTrace("PreTest", "IsFormDeletedOrModified")
        Try
            'Si forme supprimée
            If tagShape.LessShape Then
                ' A LessShape result counts as deleted, and ShapeIndex is not read in that case.
                isUpdate = True
            ElseIf presentation.Slides(numSlide).Shapes(tagShape.ShapeIndex).AutoShapeType = -2 Then
                ' An AutoShapeType of -2 at ShapeIndex is treated as no change. Any other type
                ' that differs from typeForm is treated as modified; for example, a rectangle in
                ' place of the triangle sets isUpdate to True.
                isUpdate = False
                'Si forme modifiée
            ElseIf presentation.Slides(numSlide).Shapes(tagShape.ShapeIndex).AutoShapeType <> typeForm Then
                isUpdate = True
            End If
            'Verifie si la forme ciblée n'est pas partiellement présente sur la slide ciblée
            Dim nbrTag As Integer = tag.CountTagShape(presentation, 1, Resources.GetStringValue("Var_TagTriangle"), Nothing)
            ' The count runs after the type checks and can only turn isUpdate on. Two tagged
            ' shapes on slide 1, such as the triangle and a pasted copy, trigger the warning even
            ' when the type matched. The count always uses slide 1, whatever numSlide is.
            If nbrTag > 1 Then
                isUpdate = True
            End If
            If isUpdate Then
                With messageBoxContent
                    ' The message and title come from the resourceManager argument, while the tag
                    ' name above is read from the Resources property.
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                at.Tracehelp.FinTrace("PreTest", "IsFormDeletedOrModified", "ShowDialogAndStartAgain")
                ' The message box content travels on the ReadyState. PreTest returns it unchanged,
                ' so the caller can show it and start the exercise again.
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, _
                                                      messageBoxContent)
            Else
                at.Tracehelp.FinTrace("PreTest", "IsFormDeletedOrModified", "Ok")
                Return New pb.AssignedUnit.ReadyState(pb.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
        Catch ex As WindowsApplicationException
            at.Tracehelp.FinTrace("PreTest", "IsFormDeletedOrModified")
            Throw
        Catch ex As Exception
            Dim jalralor_ex As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeletedOrModified", ex)
            jalralor_ex.ErrorNumber = enuExceptionNumber.AU2x6301_IsFormDeletedOrModified_Error
            Trace.TraceError("Error : " & jalralor_ex.ToString)
            at.Tracehelp.FinTrace("PreTest", "IsFormDeletedOrModified")
            Throw jalralor_ex
        End Try
    End Function
#End Region


#Region "internal enums"
    ''' <summary>
    ''' Error numbers set on the wrapped exception in each catch block, one per lifecycle phase plus
    ''' one for IsFormDeletedOrModified, so a logged error shows where it came from.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6301_PreInit_Error = 22492653

        AU2x6301_Init_Error = 22492654

        AU2x6301_InitComplete_Error = 22492655

        AU2x6301_PreTest_Error = 22492656

        AU2x6301_Test_Error = 22492657

        AU2x6301_TestComplete_Error = 22492658

        AU2x6301_IsFormDeletedOrModified_Error = 22493342
    End Enum

#End Region

End Class
