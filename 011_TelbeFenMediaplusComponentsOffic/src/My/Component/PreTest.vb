' Runs a series of checks on a PowerPoint presentation that is driven through Office interop, and
' reports each outcome as an AssignedUnit.ReadyState. A check returns Ok, or returns
' ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction together with a warning
' MessageBoxContent whose text comes from the ResourceManager. A typical sequence is CommonTasks
' to make sure PowerPoint is reachable, then GetPresentation to find the working file through its
' ByRef parameter, then the other checks on that presentation. Several checks share the Tools.Tag
' and Tools.Common helpers, and some fill ByRef values that later checks take as input
' (TagShapeOk's ShapeState feeds IsFormGrouped and IsFormDeleted). HasNumberAnimationsVisible
' differs from the rest: it returns a Boolean and uses window handles and UI Automation to inspect
' and change the ribbon.
Imports System.ComponentModel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.XML
Imports System.Drawing

Namespace My.Component

    ''' <summary>
    ''' Holds only Shared members and is NotInheritable, so callers never create an instance. All
    ''' state passes through parameters, ByRef arguments and ApplicationManager.Application, and no
    ''' field keeps data between calls.
    ''' </summary>
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' The numbers a method stores in WindowsApplicationException.ErrorNumber when it wraps an
        ''' unexpected exception. Each value is distinct but they are not in sequence (FinalTasks,
        ''' HasNumberAnimationsVisible and hasDesignName sit well apart from the others), so add new
        ''' members with explicit values that do not clash with the existing ones.
        ''' </summary>
        Friend Enum enuExceptionNumber
            PreTest_CommonTasks_Error = 22493278
            PreTest_FinalTasks_Error = 22493339
            PreTest_GetPresentation_Error = 22493279
            PreTest_IsPresentationActive_Error = 22493280
            PreTest_IsNumberparagraphOK_Error = 22493281
            PreTest_isUrbainTheme_Error = 22493282
            PreTest_SlidesOk_Error = 22493283
            PreTest_TagOk_Error = 22493284
            PreTest_NumberDesignsOk_Error = 22493285
            PreTest_TagShapesDesignsOk_Error = 22493286
            PreTest_TagDesignsLayoutSMOk_Error = 22493287
            PreTest_AllParagraphsCorrect_Error = 22493288
            PreTest_SlideLayoutOk_Error = 22493289
            PreTest_TagShapeOk_Error = 22493290
            PreTest_IsFormGrouped_Error = 22493291
            PreTest_IsFormDeleted_Error = 22493292
            PreTest_ObjectDeletedOrAdded_Error = 22493293
            PreTest_MoreWordsOK_Error = 22493294
            PreTest_IsWordOK_Error = 22493295
            PreTest_AnimationVisibleOk_Error = 22493296
            PreTest_IsSlideMasterOK_Error = 22493297
            PreTest_GetGraphInformation_Error = 22493298
            PreTest_SeriesGraph_Error = 22493299
            PreTest_NewShapeInMask_Error = 22493300
            PreTest_isTableOk_Error = 22493301
            PreTest_HasNumberAnimationsVisible_Error = 22493358
            PreTest_hasDesignName_Error = 22493359
        End Enum

        ''' <summary>
        ''' Effectue les tests horizontaux réalisés après la réalisation de l'exercice
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function CommonTasks(ByVal resources As Base.V1.ResourceManager) As AssignedUnit.ReadyState
            ' Filled only on the two failure branches. The Ok branch returns a ReadyState built
            ' without dialog content.
            Dim oDialogContent As MessageBoxContent

            ' Each DebutTrace is matched by a FinTrace on the path out. Normal returns pass a
            ' label (Ok or the ReadyState name), while the exception paths call FinTrace without
            ' one.
            Tracehelp.DebutTrace("PreTest", "CommonTasks")
            Try

                ' Turns the state reported by ApplicationManager into a ReadyState. Ok falls
                ' through to the final return, IsBusy asks the user to act and then wait, and
                ' every other value, including states added to the enum later, leads to a restart.
                Select Case ApplicationManager.IsApplicationAlive()
                    Case ApplicationManager.EnuApplicationSate.Ok
                        ' Rien à faire
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ' A busy application gets ShowDialogAndWaitForManualAction, so the caller
                        ' shows General_Message_AL and waits for the user instead of restarting
                        ' the exercise.
                        oDialogContent = New MessageBoxContent()
                        With oDialogContent
                            .Message = resources.GetStringValue("General_Message_AL")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        End With
                        Tracehelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oDialogContent)
                    ' Case Else catches IsDead and any other value, so a state added to the enum
                    ' later also ends in ShowDialogAndStartAgain with General_Message_AM unless it
                    ' gets its own Case.
                    Case Else 'ApplicationManager.EnuApplicationSate.IsDead
                        oDialogContent = New MessageBoxContent()
                        With oDialogContent
                            .Message = resources.GetStringValue("General_Message_AM")
                            .Title = resources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        End With
                        Tracehelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End Select

                ' Only the Ok case of the Select reaches this line, because both other branches
                ' return early.
                Tracehelp.FinTrace("PreTest", "CommonTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException already carries its own number and trace, so it is
                ' rethrown unchanged with Throw, which keeps its stack. This pattern repeats in
                ' every check below.
                Tracehelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other exception is wrapped once with the method's enuExceptionNumber value
                ' and logged through Trace.TraceError before it is thrown. That way callers only
                ' ever see WindowsApplicationException coming out of these checks.
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction CommonTasks du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "CommonTasks")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Always returns Ok. Its Try/Catch follows the same wrap-and-rethrow pattern as the other
        ''' checks, so logic added here later gets the same error numbering.
        ''' </summary>
        Friend Shared Function FinalTasks(ByVal resources As AssignedUnit.ResourceManager) As AssignedUnit.ReadyState
            Dim objRegEdtiKey As Microsoft.Win32.RegistryKey = Nothing
            Tracehelp.DebutTrace("PreTest", "FinalTasks")
            Try
                Tracehelp.FinTrace("PreTest", "FinalTasks", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction FinalTasks du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_FinalTasks_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "FinalTasks")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Permet de verifier que le powerpoint a été ouvert depuis la plateforme web.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetPresentation(ByVal resources As AssignedUnit.ResourceManager, ByVal paths As Paths,
                                               ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
                                               ByVal presentationName As String) As AssignedUnit.ReadyState

            ' Created up front but filled only when no open presentation matches the working file.
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "GetPresentation")
            Try
                ' With no presentations open the ByRef parameter is set to Nothing, so the check
                ' below reports the file as missing.
                If ApplicationManager.Application.Presentations.Count = 0 Then
                    presentation = Nothing
                Else
                    With ApplicationManager.Application
                        ' Runs through every open presentation. A match leaves the loop with
                        ' presentation still set to it, and each non-match resets presentation to
                        ' Nothing. If nothing matches, the caller's variable therefore ends up
                        ' Nothing, not set to the last presentation tried.
                        For Each Pr In .Presentations
                            presentation = CType(Pr, Microsoft.Office.Interop.PowerPoint.Presentation)
                            ' Both sides go through paths.encodePath and ToLower, so the match
                            ' ignores case. The open file's FullName first goes through
                            ' formatLocalSkyDrivePath, and the expected name comes from
                            ' paths.WorkingFile for presentationName. Two paths that differ only
                            ' in letter case count as the same file.
                            If paths.encodePath(paths.formatLocalSkyDrivePath(presentation.FullName, resources, "")).ToLower() = paths.encodePath(paths.WorkingFile(resources, presentationName)).ToLower() Then
                                Exit For
                            End If
                            presentation = Nothing
                        Next
                    End With
                End If
                ' Covers both an empty Presentations collection and a loop that found no match,
                ' and answers with a restart and General_Message_C.
                If presentation Is Nothing Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_C")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "GetPresentation", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                ' On success the caller's presentation variable holds the matching interop object,
                ' which the later checks take as their presentation argument.
                Tracehelp.FinTrace("PreTest", "GetPresentation", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "GetPresentation")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentation du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_GetPresentation_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "GetPresentation")
                Throw oException
            End Try


        End Function

        ''' <summary>
        ''' Je vérifie que la présentation est à l'avant-plan ?
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsPresentationActive(ByVal resources As Base.V1.ResourceManager,
                                                    ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As AssignedUnit.ReadyState

            ' Filled only when another presentation is in front.
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "IsPresentationActive")
            Try

                ' Compares the given presentation with
                ' ApplicationManager.Application.ActivePresentation. When they differ, the user is
                ' asked to bring the right file forward and the caller waits
                ' (ShowDialogAndWaitForManualAction) instead of restarting.
                If Not presentation.Equals(ApplicationManager.Application.ActivePresentation) Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_A")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "IsPresentationActive", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsPresentationActive", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsPresentationActive")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du PreTest", ex)
                Trace.TraceError("Error : " & oException.ToString())
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsPresentationActive_Error
                Tracehelp.FinTrace("PreTest", "IsPresentationActive")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Dans l'exercice Thème en introduction, seul les themes base sur
        ''' le theme office et son deriver sont authorises
        ''' </summary>
        ''' <param name="oTheme"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function isFacetteTheme(ByVal resources As Base.V1.ResourceManager, ByVal oTheme As Microsoft.Office.Core.OfficeTheme) As AssignedUnit.ReadyState

            ' Tools.OfficeTheme decides whether the theme is accepted. This method only turns that
            ' Boolean into a ReadyState with General_Message_F.
            Dim theme As New Tools.OfficeTheme()
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "isFacetteTheme")
            Try
                ' A theme that Tools.OfficeTheme rejects forces a restart. Any exception raised by
                ' the helper is wrapped below.
                If Not theme.isFacetteTheme(oTheme) Then
                    oDialogContent = New MessageBoxContent()
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_F")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "isFacetteTheme", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "isFacetteTheme", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "isFacetteTheme")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction isFacetteTheme du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_isUrbainTheme_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "isFacetteTheme")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que le nombre de slides dans la présentation n'a pas changé
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="iStartSlidesCount"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function SlidesOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iStartSlidesCount As Integer) As AssignedUnit.ReadyState
            ' Takes the flags TooSlide, LessSlide and UnorderedSlide from
            ' Tools.Tag.CheckPresentationSlides.
            Dim oSlideState As Tools.Tag.SlideState
            Dim oDialogContent As New MessageBoxContent()
            Dim oTools As New Tools.Tag()
            Tracehelp.DebutTrace("PreTest", "SlidesOk")
            ' This call sits before the Try, so an exception thrown here reaches the caller as it
            ' is, without the wrapping and without the closing FinTrace that the Catch blocks add.
            oSlideState = oTools.CheckPresentationSlides(presentation, iStartSlidesCount)
            Try
                ' A count that is too high or too low both give General_Message_B. VB's Or reads
                ' both flags, which has no cost here since they are plain fields.
                If oSlideState.TooSlide Or oSlideState.LessSlide Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_B")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                ElseIf oSlideState.UnorderedSlide Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_E")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "SlidesOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SlidesOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction SlidesOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_SlidesOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "SlidesOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que la sauvegarde initiale a été effectuée et qu'il n'y a pas eu de sauvegarde dans un autre fichier
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As AssignedUnit.ReadyState
            ' Shared by the single failure branch.
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "TagOk")
            Try
                ' Only checks that the presentation has at least one tag. The tag names and values
                ' are not read. A presentation with no tags gets General_Message_D and a restart.
                If presentation.Tags.Count = 0 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "TagOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "TagOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_TagOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "TagOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que le nombre de page de base reste identique, ajout de page de base = exercice incorrect
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <param name="nNumDesign"></param>
        ''' <returns></returns>
        Friend Shared Function NumberDesignsOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal nNumDesign As Integer) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "NumberDesignsOk")
            Try
                ' Any difference fails, whether designs were added or removed. For example
                ' nNumDesign = 2 with three designs present gives a restart, and so does
                ' nNumDesign = 2 with one design.
                If presentation.Designs.Count <> nNumDesign Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "NumberDesignsOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "NumberDesignsOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction NumberDesignsOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_NumberDesignsOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Verificacion de la existencia del nombre del objeto Design.
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <param name="nameDesign"></param>
        ''' <param name="numDesign"></param>
        ''' <returns></returns>
        Friend Shared Function hasDesignName(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal nameDesign As String, Optional ByRef numDesign As Integer = 0) As AssignedUnit.ReadyState
            ' Used only when no design name matches.
            Dim oDialogContent As New MessageBoxContent
            Dim isDesignNameFound As Boolean = False
            Tracehelp.DebutTrace("PreTest", "hasDesignName")

            Try
                ' The Designs collection starts at 1, so i runs from 1 to Count. An empty
                ' collection skips the loop and fails the check.
                For i = 1 To presentation.Designs.Count
                    ' Both names are lower-cased, so the match ignores case. With designs "Office"
                    ' and "Facette" and nameDesign "FACETTE", the match happens at i = 2.
                    If presentation.Designs(i).Name.ToLower = nameDesign.ToLower Then
                        isDesignNameFound = True
                        ' Returns the 1-based index of the first match through the optional ByRef
                        ' parameter. When no design matches, numDesign keeps the value the caller
                        ' passed.
                        numDesign = i
                        Exit For
                    End If
                Next

                ' No matching name gives General_Message_D and a restart.
                If Not isDesignNameFound Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "hasDesignName", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If
                Tracehelp.FinTrace("PreTest", "hasDesignName", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "hasDesignName")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction hasDesignName du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_hasDesignName_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "hasDesignName")
                Throw oException
            End Try
        End Function

        ''' <summary>
        ''' Contrler si tous les tags Shapes du Design sont présents dans la page.
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <param name="iShapeCount"></param>
        ''' <returns></returns>
        Friend Shared Function TagShapesDesignsOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iShapeCount As Integer) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Dim mytags As New Tools.Tag
            Tracehelp.DebutTrace("PreTest", "TagShapesDesignsOk")
            Try
                ' Delegates to Tools.Tag.CheckDesignSM with the expected shape count and 0 as
                ' third argument, and only reads SlideMasterOk from its result.
                If Not mytags.CheckDesignSM(presentation, iShapeCount, 0).SlideMasterOk Then
                    With oDialogContent

                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagShapesDesignsOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_TagShapesDesignsOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Thin wrapper around Tools.Tag.CheckDesignLayoutSM. iNumMaster and NumberLayout default
        ''' to 0 and are passed through unchanged, so their meaning when left at 0 depends on that
        ''' helper. A false SlideMasterOk leads to General_Message_D and a restart.
        ''' </summary>
        Friend Shared Function TagDesignsLayoutSMOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal iNumMaster As Integer = 0, Optional NumberLayout As Integer = 0) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Dim mytags As New Tools.Tag
            Tracehelp.DebutTrace("PreTest", "TagDesignsLayoutSMOk")
            Try
                ' Unlike CheckDesignSM, this helper also receives the ResourceManager.
                If Not mytags.CheckDesignLayoutSM(resources, presentation, iNumMaster, NumberLayout).SlideMasterOk Then
                    With oDialogContent

                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagDesignsLayoutSMOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_TagDesignsLayoutSMOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw oException
            End Try

        End Function


        ''' <summary>
        ''' Compares the legacy PpSlideLayout of slide iSlide with oLayout. Slides starts at 1, and
        ''' an index outside the range raises a COM error that is wrapped as
        ''' PreTest_SlideLayoutOk_Error.
        ''' </summary>
        Friend Shared Function SlideLayoutOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal oLayout As Microsoft.Office.Interop.PowerPoint.PpSlideLayout) As AssignedUnit.ReadyState

            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "SlideLayoutOk")
            Try

                ' Any layout other than the expected one gives General_Message_N and a restart.
                ' The slide's CustomLayout is not looked at here.
                If presentation.Slides(iSlide).Layout <> oLayout Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_N")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "SlideLayoutOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "SlideLayoutOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction SlideLayoutOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_SlideLayoutOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que toutes les AutoFormes où se trouve du texte pour couche 1 sont bien toujours présentes
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function TagShapeOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
                                          ByVal numSlide As Integer, ByVal textTag As String, ByRef returnShape As Tools.Tag.ShapeState,
                                          Optional ByVal isTextEmpty As Boolean = False) As AssignedUnit.ReadyState

            Dim oDialogContent As New MessageBoxContent()
            Dim mytags As New Tools.Tag
            Dim oTextFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
            Tracehelp.DebutTrace("PreTest", "TagShapeOk")
            ' Runs before the Try, so the ByRef ShapeState reaches the caller even when a later
            ' step fails, and an exception from this helper escapes without being wrapped. Passing
            ' False as the last argument means the search does not look inside groups.
            returnShape = mytags.CheckPresentationShape(presentation, numSlide, textTag, False)
            Try
                ' One General_Message_D dialog serves both failure cases below, a missing shape
                ' and an empty text.
                With oDialogContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With
                Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                ' LessShape means the tagged shape was not found on slide numSlide, which ends the
                ' check with a restart.
                If returnShape.LessShape Then
                    Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If
                ' From here on the shape exists, so ShapeIndex is used as an index into the
                ' slide's Shapes collection.
                If returnShape.LessShape = False Then
                    ' Reading TextFrame on a shape that cannot hold text raises a COM error, which
                    ' is wrapped as PreTest_TagShapeOk_Error.
                    oTextFrame = presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).TextFrame
                    ' isTextEmpty = True makes text mandatory. It does not require empty text.
                    ' Left at its default of False, an empty shape passes.
                    If isTextEmpty Then
                        ' Trim means text made only of spaces counts as empty. For example "   "
                        ' fails when isTextEmpty is True, while " a " passes.
                        If oTextFrame.TextRange.Text.ToString().Trim() = String.Empty Then
                            Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                        End If
                    End If
                End If

                Tracehelp.FinTrace("PreTest", "TagShapeOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagShapeOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagShapeOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_TagShapeOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "TagShapeOk")
                Throw oException
            Finally
                ' Drops the local references to the helper and the text frame. The returned
                ' ShapeState is not affected.
                mytags = Nothing
                oTextFrame = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que le nombre de paragraphes est toujours le même que dans l'état initial
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="iSlide"></param>
        ''' <param name="iShape"></param>
        ''' <param name="iInitPar"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsNumberparagraphOK(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal iShape As Integer, ByVal iInitPar As Integer) As AssignedUnit.ReadyState
            ' Tools.Common supplies the paragraph count. This check only compares it with the
            ' initial count.
            Dim oDialogContent As New MessageBoxContent()
            Dim mycommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsNumberparagraphOK")
            Try
                ' Any difference fails, whether paragraphs were added or removed. For example
                ' iInitPar = 3 with 4 paragraphs now present fails.
                If mycommon.CountParagraphs(presentation, iSlide, iShape) <> iInitPar Then
                    With oDialogContent
                        ' The placeholder #1 in General_Message_K becomes the slide number. With
                        ' iSlide = 3 the user sees "3" where the resource text has #1.
                        .Message = resources.GetStringValue("General_Message_K").Replace("#1", iSlide.ToString)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsNumberparagraphOK du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsNumberparagraphOK_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw oException
            Finally
                mycommon = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Je controle si tous les nombre de paragraphe dans un tag son exact
        ''' Je ne contrôle pas s'il y a un le texte ou non, ni si la forme existe.
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        Friend Shared Function AllParagraphsCorrect(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Dim myCommon As New Tools.Common
            ' Works as an accumulator. Failures clear it and nothing sets it back, so every slide
            ' is checked and a single dialog reports all problems.
            Dim isCountParagraphsOk As Boolean = True

            Tracehelp.DebutTrace("PreTest", "AllParagraphsCorrect")
            Try
                ' Every slide is visited. The expected layout is shape 1 as a one-paragraph text
                ' and shape 2 with a count that depends on the slide number.
                For iSlide As Integer = 1 To presentation.Slides.Count
                    ' Each slide needs at least two shapes, or Shapes(2) raises a COM error that
                    ' becomes PreTest_AllParagraphsCorrect_Error. VB's Or reads both HasTextFrame
                    ' values even when the first is already False.
                    If presentation.Slides(iSlide).Shapes(1).HasTextFrame = False Or presentation.Slides(iSlide).Shapes(2).HasTextFrame = False Then
                        isCountParagraphsOk = False
                    End If

                    'Verificando si existe 1 paragraphs en la forma no 1
                    If myCommon.CountParagraphs(presentation, iSlide, 1) <> 1 Then
                        isCountParagraphsOk = False
                    End If

                    ' Expected paragraph counts in shape 2: 1 on slide 1, 4 on slide 2, 7 on slide
                    ' 3 and 8 on every later slide. For example a fifth slide whose shape 2 has 7
                    ' paragraphs clears the flag.
                    Select Case iSlide
                        Case 1
                            ' On the first slide shape 2 must hold exactly one paragraph, the same
                            ' as shape 1.
                            If myCommon.CountParagraphs(presentation, iSlide, 2) <> 1 Then
                                isCountParagraphsOk = False
                            End If
                        Case 2
                            ' On slide 2 exactly four paragraphs are accepted. Three or five both
                            ' fail.
                            If myCommon.CountParagraphs(presentation, iSlide, 2) <> 4 Then
                                isCountParagraphsOk = False
                            End If
                        Case 3
                            If myCommon.CountParagraphs(presentation, iSlide, 2) <> 7 Then
                                isCountParagraphsOk = False
                            End If
                        Case Else
                            If myCommon.CountParagraphs(presentation, iSlide, 2) <> 8 Then
                                isCountParagraphsOk = False
                            End If
                    End Select
                Next

                ' A single General_Message_K1 stands for all failed slides. The message does not
                ' say which slide failed.
                If Not isCountParagraphsOk Then

                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_K1")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction AllParagraphsCorrect du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_AllParagraphsCorrect_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw oException
            Finally
                myCommon = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Dans la 2 ou 3eme page, des objets ont été groupés
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="numSlide"></param>
        ''' <param name="returnShape"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsFormGrouped(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal returnShape As Tools.Tag.ShapeState) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "IsFormGrouped")
            Try
                ' Reads only the ShapeLevel of a ShapeState the caller got earlier, usually from
                ' TagShapeOk. Any level above 0 counts as grouped and gives General_Message_Z and
                ' a restart.
                If returnShape.ShapeLevel > 0 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_Z")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "IsFormGrouped", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsFormGrouped", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsFormGrouped")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsFormGrouped du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsFormGrouped_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsFormGrouped")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Dans la 3 ou 4eme page, une forme doit être enlevée
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="iSlide"></param>
        ''' <param name="oReturn">Retour de la classe Tool TagShape</param>
        ''' <param name="oTypeForm">Type de la forme mais facultatif</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsFormDeleted(ByVal resources As Base.V1.ResourceManager,
                                             ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation,
                                             ByVal iSlide As Integer,
                                             ByVal oReturn As Tools.Tag.ShapeState,
                                             Optional oTypeForm As Microsoft.Office.Core.MsoAutoShapeType = 0) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "IsFormDeleted")
            Try
                ' One dialog serves both the missing-shape case and the wrong-type case.
                With oDialogContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                ' Checks in order: a missing shape fails first. Then, only when oTypeForm is not
                ' 0, the shape at ShapeIndex must still have that AutoShapeType. Because AndAlso
                ' short-circuits, the default value 0 never touches the shape, so the type check
                ' is switched off.
                If oReturn.LessShape = True Then
                    Tracehelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                ElseIf oTypeForm <> 0 AndAlso presentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType <> oTypeForm Then
                    Tracehelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsFormDeleted", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsFormDeleted")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsFormDeleted du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsFormDeleted_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsFormDeleted")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle si un objet a été effacé ou ajouté, déplacé ou renommé ne changera rien.
        ''' </summary>
        ''' <param name="iNumSlide"></param>
        ''' <param name="sFrameName"></param>
        ''' <param name="bGroup"></param>
        ''' <param name="initialNumberObject"></param>
        ''' <param name="sObjectName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ObjectDeletedOrAdded(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumSlide As Integer, ByVal sFrameName As String, ByVal bGroup As Boolean, ByVal initialNumberObject As Integer, ByVal sObjectName As String) As AssignedUnit.ReadyState
            ' Set by whichever counter the Select below picks.
            Dim oDialogContent As New MessageBoxContent()
            Dim myCommon As New Tools.Common
            Dim graphcount As List(Of Tools.Common.GraphResult) = Nothing
            Dim mytags As New Tools.Tag

            Tracehelp.DebutTrace("PreTest", "ObjectDeletedOrAdded")
            Try
                ' The object kind is chosen by comparing the lower-cased sObjectName with three
                ' lower-cased base-string resources, so callers must pass one of those names. Both
                ' sides are lower-cased, so case does not matter.
                Select Case sObjectName.ToLower
                    ' For each kind the helper is called with -1 as its second argument and
                    ' returns a list whose Count is compared with the initial count.
                    Case resources.GetBaseStringValue("Var_ObjectName1").ToLower 'Diagramme
                        graphcount = myCommon.GetGraphCount(presentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName2").ToLower 'Table
                        graphcount = myCommon.GetTableCount(presentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName3").ToLower  'SmartArt
                        graphcount = myCommon.GetSmartArtCount(presentation, -1)
                End Select

                ' VB's Or evaluates both sides, so CheckPresentationShape always runs, even when
                ' the count has already failed. Fails if the number of objects differs or the
                ' named frame is not found on slide iNumSlide (bGroup tells the search whether to
                ' look in groups). For example initialNumberObject = 1 with two tables present
                ' fails.
                If graphcount.Count <> initialNumberObject Or Not mytags.CheckPresentationShape(presentation, iNumSlide, sFrameName, bGroup).ShapeFound Then
                    With oDialogContent
                        ' The object name the caller passed replaces #1 in General_Message_L.
                        .Message = resources.GetStringValue("General_Message_L").Replace("#1", sObjectName)
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction ObjectDeletedOrAdded du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_ObjectDeletedOrAdded_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que les mots (ou phrases) à ne pas corriger sont toujours présents aux bons endroits
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="iSlide"></param>
        ''' <param name="iShape"></param>
        ''' <param name="sText"></param>
        ''' <param name="iCountWord"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function MoreWordsOK(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal iShape As Integer, ByVal sText As String, ByVal iCountWord As Integer) As AssignedUnit.ReadyState

            Dim oDialogContent As New MessageBoxContent()
            Dim myTextRange As Microsoft.Office.Core.TextRange2 = Nothing
            Dim myCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "MoreWordsOK")
            Try
                ' Reads the text through TextFrame2, which returns the Office Core TextRange2 type
                ' that Tools.Common.FindMoreWords expects.
                myTextRange = presentation.Slides(iSlide).Shapes(iShape).TextFrame2.TextRange
                ' Exactly one occurrence is accepted. Both branches produce the same
                ' General_Message_D dialog. A result above 1 means extra copies and 0 means none.
                ' FindMoreWords is called again on the next branch, so it runs twice when the
                ' first result is not above 1.
                If myCommon.FindMoreWords(myTextRange, sText, iCountWord) > 1 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                ElseIf myCommon.FindMoreWords(myTextRange, sText, iCountWord) = 0 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "MoreWordsOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "MoreWordsOK")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction MoreWordsOK du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_MoreWordsOK_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "MoreWordsOK")
                Throw oException
            Finally
                myTextRange = Nothing
                myCommon = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Contrôle qu'un mot particulier d'une forme qui doit toutjours être là est bien là
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="numSlide"></param>
        ''' <param name="numShape"></param>
        ''' <param name="numParagraph"></param>
        ''' <param name="text"></param>
        ''' <param name="iPos"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsWordOK(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal numShape As Integer, ByVal numParagraph As Integer, ByVal text As String, ByRef iPos As Integer) As AssignedUnit.ReadyState

            Dim oDialogContent As New MessageBoxContent()
            Dim myTextRange As Microsoft.Office.Core.TextRange2 = Nothing
            Dim myCommon As New Tools.Common
            Dim isTextOK As Boolean = True
            Tracehelp.DebutTrace("PreTest", "IsWordOK")
            Try
                ' numShape is a 1-based index into the slide's Shapes collection. Missing shapes
                ' or shapes without text raise COM errors that are wrapped as
                ' PreTest_IsWordOK_Error.
                myTextRange = presentation.Slides(numSlide).Shapes(numShape).TextFrame2.TextRange
                ' Rejects text that occurs more than once. The False argument is passed to
                ' FindText as it stands. A count of 0 is not rejected here, because the position
                ' check below catches it.
                If myCommon.FindText(myTextRange, text, False) > 1 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                ' Searches for the text in paragraph numParagraph and returns the result through
                ' the ByRef iPos. The last argument 1 is passed as given.
                iPos = myCommon.GetTextPosition(myTextRange, numParagraph, text, 1)
                ' A position of 0 means the text is not in that paragraph. iPos has already been
                ' set to 0 for the caller by then.
                If iPos = 0 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsWordOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsWordOK")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsWordOK du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsWordOK_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsWordOK")
                Throw oException
            Finally
                myTextRange = Nothing
                myCommon = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que les animations sont toujours visibles (désactivées)
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function AnimationVisibleOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "AnimationVisibleOk")
            Try

                ' Only msoFalse fails. msoTrue and the other tri-state values pass. The user is
                ' asked to fix the setting, and the caller waits instead of restarting.
                If presentation.SlideShowSettings.ShowWithAnimation = Microsoft.Office.Core.MsoTriState.msoFalse Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_M")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "AnimationVisibleOk", "ShowDialogAndWaitForManualAction")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "AnimationVisibleOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction AnimationVisibleOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_AnimationVisibleOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Checks the slide master, then the custom layout behind slide numSlide. customLayout is
        ''' found by name in master numMaster and returned ByRef even when the layout check then
        ''' fails. The overload below works the same way for master 1 and also compares paragraph
        ''' counts.
        ''' </summary>
        Friend Shared Function IsSlideMasterOK(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal countShapeD As Integer, ByVal numSlide As Integer, ByRef customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, Optional ByVal shapeLayout As Integer = 0, Optional numMaster As Integer = 1) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Dim mycommon As New Tools.Common
            Dim mycontainer As New Tools.Tag
            Tracehelp.DebutTrace("PreTest", "IsSlideMasterOK")

            Try
                ' Prepared up front because both failure branches return the same
                ' General_Message_N dialog.
                With oDialogContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                ' The master must pass Tools.Tag.CheckDesignSM for countShapeD shapes before the
                ' layout is looked up. When it fails, the function returns before customLayout is
                ' assigned, so the ByRef argument keeps the caller's value.
                If Not mycontainer.CheckDesignSM(presentation, countShapeD, 0).SlideMasterOk Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                ' Finds the layout in master numMaster by the name of the layout slide numSlide
                ' uses. Finding it by name this way means the check still works if the slide was
                ' moved to a layout object with the same name.
                customLayout = mycommon.GetMasterCustomLayout(presentation.Slides(numSlide).CustomLayout.Name, presentation, numMaster)

                'Vérifier que le nombre de formes est correct 
                If Not mycontainer.CheckPresentationSlideMasterLayout(customLayout, shapeLayout) Then
                    ' Reached when CheckPresentationSlideMasterLayout rejects the layout for the
                    ' expected shape count shapeLayout.
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsSlideMasterOK du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsSlideMasterOK_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw oException
            Finally
                mycontainer = Nothing
                mycommon = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Contrôle que le décompte des paragraphes, que ce soit dans la page de base, la page de titre ou la page de masque est toujours identique
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <param name="iShapeCount"></param>
        ''' <param name="iSlide"></param>
        ''' <param name="iParagraph"></param>
        ''' <param name="oCustomLayout"></param>
        ''' <param name="iShapeLayout"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function IsSlideMasterOK(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iShapeCount As Integer, ByVal iSlide As Integer, ByVal iParagraph As Integer, ByRef oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, ByVal iShapeLayout As Integer) As AssignedUnit.ReadyState
            ' Same steps as the overload above with master 1 fixed, plus a paragraph check on both
            ' the layout and the master's text style.
            Dim oDialogContent As New MessageBoxContent()
            Dim mycontainer As New Tools.Tag
            Dim mycommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsSlideMasterOK")
            Try
                With oDialogContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                ' Checks the master before the layout lookup. On failure oCustomLayout is left
                ' unchanged for the caller.
                If Not mycontainer.CheckDesignSM(presentation, iShapeCount, 0).SlideMasterOk Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If
                ' The master number is fixed at 1 here, unlike the overload above, where the
                ' caller chooses it.
                oCustomLayout = mycommon.GetMasterCustomLayout(presentation.Slides(iSlide).CustomLayout.Name, presentation, 1)

                'Vérifier que le nombre de formes est correct 
                If Not mycontainer.CheckPresentationSlideMasterLayout(oCustomLayout, iShapeLayout) Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                ElseIf oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> iParagraph Or presentation.SlideMaster.TextStyles(3).TextFrame.TextRange.Paragraphs(-1, -1).Count <> iParagraph Then
                    ' Reached when the shape count is wrong. The ElseIf above then requires that
                    ' layout shape 2 and SlideMaster.TextStyles(3), the body style, both have
                    ' exactly iParagraph paragraphs. Paragraphs(-1, -1) returns all paragraphs.
                    ' VB's Or evaluates both counts.
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsSlideMasterOK du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_IsSlideMasterOK_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw oException
            Finally
                mycontainer = Nothing
                mycommon = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Passes only when the chart read by GetGraphInformation has at least one data series.
        ''' Zero series gives General_Message_D and a restart. Each call writes an XML copy of the
        ''' presentation to disk.
        ''' </summary>
        Friend Shared Function SeriesGraph(ByVal resources As AssignedUnit.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Paths As Paths) As AssignedUnit.ReadyState
            Dim myGraphInformation As GraphInformation
            Dim oDialogContent As New MessageBoxContent()
            Tracehelp.DebutTrace("PreTest", "SeriesGraph")
            Try
                ' The Paths instance is passed on so that GetGraphInformation can choose the
                ' folder for the XML copy.
                myGraphInformation = GetGraphInformation(resources, presentation, Paths)
                'Vérifier que le nombre de series est au moins de 1
                If myGraphInformation.DataSeriesCount = 0 Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "SeriesGraph", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "SeriesGraph", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SeriesGraph")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction SeriesGraph du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_SeriesGraph_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "SeriesGraph")
                Throw oException
            End Try

        End Function

        ''' <summary>
        ''' Result of GetGraphInformation. When the chart part or its plotArea is missing, the
        ''' fields keep their defaults: the two strings are Nothing and DataSeriesCount is 0.
        ''' </summary>
        Private Structure GraphInformation
            ''' <summary>
            ''' Local name of an element inside plotArea, read by position.
            ''' </summary>
            Public GraphType As String
            ''' <summary>
            ''' Number of c:ser elements found anywhere under plotArea.
            ''' </summary>
            Public DataSeriesCount As Integer
            ''' <summary>
            ''' First attribute of the last c:grouping element met under plotArea.
            ''' </summary>
            Public SsGraphType As String
        End Structure

        ''' <summary>
        ''' Reads chart data without going through the chart object model. It saves a copy of the
        ''' presentation as a single XML package, finds the chart1.xml part and runs an XmlReader
        ''' over its plotArea. A presentation without that part returns an empty GraphInformation.
        ''' It does not raise an error in that case.
        ''' </summary>
        Private Shared Function GetGraphInformation(ByVal resources As AssignedUnit.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Paths As Paths) As GraphInformation
            Dim oXmlDocument As New XmlDocument
            Dim oNamespaceManager As Xml.XmlNamespaceManager = Nothing
            Dim oXPathNavigator As XPath.XPathNavigator = Nothing
            Dim oNodeIterator1 As XPath.XPathNodeIterator = Nothing
            Dim oNodeIterator2 As XPath.XPathNodeIterator = Nothing
            Dim sPath As String
            Dim oReturnInfo As New GraphInformation

            Tracehelp.DebutTrace("PreTest", "GetGraphInformation")
            Try
                ' The copy always has the same file name in the folder given by Paths(resources),
                ' so each call overwrites the previous copy.
                sPath = Paths(resources) & "\PowerPoint.xml"
                ' SaveCopyAs writes the copy and leaves the open presentation and its saved file
                ' name unchanged. The XML presentation format stores every part as a pkg:part
                ' element, which is the structure the XPath below expects.
                presentation.SaveCopyAs(sPath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
                ' With no XmlResolver, Load does not fetch external resources that the file refers
                ' to.
                oXmlDocument.XmlResolver = Nothing
                oXmlDocument.Load(sPath)

                oNamespaceManager = New Xml.XmlNamespaceManager(oXmlDocument.NameTable)
                ' The package namespace is taken from the root element, so the pkg prefix in the
                ' XPath matches whatever URI the saved file uses.
                oNamespaceManager.AddNamespace("pkg", oXmlDocument.DocumentElement.NamespaceURI)
                oXPathNavigator = oXmlDocument.CreateNavigator
                ' Only the part named /ppt/charts/chart1.xml is examined. Charts stored in other
                ' chart parts are ignored.
                oNodeIterator1 = oXPathNavigator.Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", oNamespaceManager)

                ' No matching part means there is no chart to read, and the default
                ' GraphInformation is returned.
                If (oNodeIterator1.MoveNext = True) Then
                    ' Moves from pkg:xmlData to its first child element, the root of the chart
                    ' XML, so the relative select below starts there.
                    oNodeIterator1.Current.MoveToChild(XPath.XPathNodeType.Element)
                    ' Registers c with whatever URI the c prefix has in scope at that node, so the
                    ' lookup depends on the chart XML using the c prefix.
                    oNamespaceManager.AddNamespace("c", oNodeIterator1.Current.GetNamespace("c"))
                    ' Only the first plotArea under c:chart is read.
                    oNodeIterator2 = oNodeIterator1.Current.Select("c:chart/c:plotArea", oNamespaceManager)

                    If (oNodeIterator2.MoveNext = True) Then
                        ' ReadSubtree limits the reader to the plotArea element and its
                        ' descendants.
                        Dim oXmlReader As Xml.XmlReader = oNodeIterator2.Current.ReadSubtree
                        ' The first Read lands on plotArea itself. Two more Reads follow, and the
                        ' node reached then gives GraphType. Any whitespace or layout node in
                        ' between changes which name is picked.
                        If (oXmlReader.Read = True) Then
                            oXmlReader.Read()
                            oXmlReader.Read()
                            ' Local name only, without the prefix.
                            oReturnInfo.GraphType = oXmlReader.LocalName
                        End If
                        ' Continues from the current position to the end of the subtree, so
                        ' elements already passed are not counted again.
                        While (oXmlReader.Read)
                            ' Matches on the qualified name, prefix included, so a grouping
                            ' element written with another prefix would not match. Only start
                            ' elements count, not end tags.
                            If (oXmlReader.Name = "c:grouping" And oXmlReader.NodeType = Xml.XmlNodeType.Element) Then
                                If (oXmlReader.HasAttributes = True) Then
                                    ' Takes the first attribute whatever its name. Later grouping
                                    ' elements overwrite earlier ones.
                                    oReturnInfo.SsGraphType = oXmlReader.GetAttribute(0)
                                End If
                            End If
                            ' Counts every c:ser start element at any depth in plotArea. For
                            ' example a chart with one grouping holding three series gives
                            ' DataSeriesCount = 3.
                            If (oXmlReader.Name = "c:ser" And oXmlReader.NodeType = Xml.XmlNodeType.Element) Then
                                oReturnInfo.DataSeriesCount += 1
                            End If
                        End While
                    End If
                End If
                Tracehelp.FinTrace("PreTest", "GetGraphInformation", "oReturnInfo")

                ' The structure is returned by value, so the caller gets its own copy of the
                ' fields.
                Return oReturnInfo
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "GetGraphInformation")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetGraphInformation du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_GetGraphInformation_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "GetGraphInformation")
                Throw oException
            Finally
                ' Releases the local XML objects. The XML file on disk is not deleted.
                oXmlDocument = Nothing
                oNamespaceManager = Nothing
                oXPathNavigator = Nothing
                oNodeIterator1 = Nothing
                oNodeIterator2 = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Verificar si se agregó nueva forma en el SlideMaster 
        ''' Si se ha agregado una nueva forma pero se emitira un ShowDialog
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <param name="iSlide">Pagina utilisada para buscar el Layout</param>
        ''' <param name="iShapeDM">Numero de formas en el SlideMaster(01)</param>
        ''' <param name="iShapeDispo">Numero Formas en el Layout disponible</param>
        ''' <returns></returns>
        Friend Shared Function NewShapeInMask(ByVal resources As Base.V1.ResourceManager, ByVal nNumMaster As Integer, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, Optional iShapeDM As Integer = 0, Optional ByVal iShapeDispo As Integer = 0) As AssignedUnit.ReadyState

            Dim oDialogContent As New MessageBoxContent
            Dim mycommon As New Tools.Common
            ' Incremented once for each master shape that passes the tag test, so after the loop
            ' it equals SlideMaster.Shapes.Count.
            Dim numShapeSlideMaster As Integer = 0
            Dim customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout

            Tracehelp.DebutTrace("PreTest", "NewShapeInMask")
            Try
                With oDialogContent
                    .Message = resources.GetStringValue("General_Message_N")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                'Cherche tous les formes sans TAG  "Identite"
                For i = 1 To presentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                    ' Any shape on the master of design nNumMaster whose Identite tag is empty
                    ' counts as added and ends the check right away with General_Message_N. Shapes
                    ' created with the presentation are expected to carry this tag.
                    If (presentation.Designs(nNumMaster).SlideMaster.Shapes(i).Tags.Item("Identite") = "") Then
                        Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                    End If
                    ' Reached only by tagged shapes. Since an untagged shape returns at once, the
                    ' loop either ends early or counts every shape.
                    numShapeSlideMaster = numShapeSlideMaster + 1
                Next

                ' Finds the custom layout by the name of the layout that slide iSlide uses, within
                ' the same master nNumMaster.
                customLayout = mycommon.GetMasterCustomLayout(presentation.Slides(iSlide).CustomLayout.Name, presentation, nNumMaster)
                For i = 1 To customLayout.Shapes.Count
                    ' Applies the same tag rule to the layout's shapes, so an untagged shape there
                    ' also fails.
                    If (customLayout.Shapes(i).Tags.Item("Identite") = "") Then
                        Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                    End If
                Next

                ' The count comparison runs only when at least one expected count is not 0. Both
                ' default to 0, which switches it off. For example iShapeDM = 5, iShapeDispo = 3
                ' and six master shapes fail. With both left at 0 only the tag tests apply.
                If (iShapeDM <> 0 Or iShapeDispo <> 0) AndAlso (numShapeSlideMaster > iShapeDM Or customLayout.Shapes.Count > iShapeDispo) Then
                    Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "NewShapeInMask", "Ok")
                ' The Ok result still carries the General_Message_N dialog content, unlike the
                ' other checks, which return Ok without content.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, oDialogContent)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "NewShapeInMask")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction NewShapeInMask du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_NewShapeInMask_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "NewShapeInMask")
                Throw oException
            Finally
                mycommon = Nothing
                customLayout = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Verifica que el objeto de table tenga la dimensiones indicadas
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="presentation"></param>
        ''' <param name="iNumSlide"></param>
        ''' <param name="iShapeIndex"></param>
        ''' <param name="iCountColumn"></param>
        ''' <param name="iCountRow"></param>
        ''' <returns></returns>
        Friend Shared Function isTableOk(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumSlide As Integer, ByVal iShapeIndex As Integer, ByVal iCountColumn As Integer, ByVal iCountRow As Integer) As AssignedUnit.ReadyState
            Dim oDialogContent As New MessageBoxContent()
            Dim oTable As Microsoft.Office.Interop.PowerPoint.Table = Nothing
            Dim vCol As Microsoft.Office.Interop.PowerPoint.Column = Nothing
            Dim bIsRowOk As Boolean = True
            Dim itmp As Integer

            Tracehelp.DebutTrace("PreTest", "isTableOk")
            Try
                ' All failure paths below fill this fresh object.
                oDialogContent = New MessageBoxContent()
                Try
                    ' Reading Table on a shape that holds no table raises a COMException. The
                    ' inner Catch turns that into General_Message_D and a restart instead of a
                    ' wrapped error. A missing slide or shape index raises the same exception type
                    ' and takes the same path.
                    oTable = presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table
                Catch ex As Runtime.InteropServices.COMException
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End Try

                ' Any difference in column or row count clears the flag. For example iCountColumn
                ' = 3 and iCountRow = 4 against a 3 by 5 table fails on the rows.
                If presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Columns.Count <> iCountColumn Or presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Rows.Count <> iCountRow Then
                    bIsRowOk = False
                End If

                Try
                    ' Reads columns 1 to iCountColumn one at a time. If one of these reads fails,
                    ' the inner Catch clears the flag instead of letting the error reach the outer
                    ' handler. With iCountColumn = 0 the loop does not run.
                    For itmp = 1 To CInt(iCountColumn)
                        vCol = presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Columns(itmp)
                    Next
                Catch ex As Exception
                    ' Any exception here, COM or not, only marks the table as wrong.
                    bIsRowOk = False
                End Try

                ' Count and column failures share the same General_Message_D dialog.
                If (bIsRowOk = False) Then
                    With oDialogContent
                        .Message = resources.GetStringValue("General_Message_D")
                        .Title = resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    End With
                    Tracehelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oDialogContent)
                End If

                Tracehelp.FinTrace("PreTest", "isTableOk", "Ok")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "isTableOk")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction isTableOk du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_isTableOk_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "isTableOk")
                Throw oException
            Finally
                vCol = Nothing
            End Try

        End Function

#Region "Fonction Animations"

        ''' <summary>
        ''' Vérifie si les animations sont ajoutées à la page Powerpoint
        ''' </summary>
        ''' <param name="presentation"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function HasNumberAnimationsVisible(ByVal resources As Base.V1.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef tabAnimation As System.Windows.Automation.AutomationElement, ByRef isVisibleAnimationPane As Boolean, ByRef isTabAnimationSelected As Boolean) As Boolean
            ' Supplies the window-handle lookups used to reach the ribbon's window.
            Dim oDialogBox As New Tools.DialogBox
            ' Becomes True only when the slide selection in the first window has animations in its
            ' main sequence. It stays False outside Normal view, when the presentation has no
            ' window, or when reading the sequence fails, and with it False the function ends up
            ' returning False.
            Dim isAnimationPersonalise As Boolean = False
            Dim tabHome As System.Windows.Automation.AutomationElement = Nothing

            Tracehelp.DebutTrace("PreTest", "HasNumberAnimationsVisible")
            Try
                ' Window 1 is read only when the presentation has at least one window and that
                ' window is in Normal view.
                If (presentation.Windows.Count > 0 AndAlso presentation.Windows.Item(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal) Then
                    ' Définition du cas facile permettant de simplifier l'exercice en mode Plan
                    ' NOTE  : Dans l'onglet NORMAL, vOs.presentation.Windows.Item(1).Selection.SlideRange.TimeLine.MainSequence.Count retourne 0 et retourne une erreur
                    Try
                        ' A main sequence with no effects returns False right away, before the
                        ' ribbon and the animation pane are looked at, so the ByRef results stay
                        ' as the caller passed them.
                        If presentation.Windows.Item(1).Selection.SlideRange.TimeLine.MainSequence.Count > 0 Then
                            isAnimationPersonalise = True
                        Else
                            Return False
                        End If
                    Catch ex As Exception
                        ' An error while reading the selection, for example when nothing suitable
                        ' is selected, counts as no animation instead of a failure.
                        isAnimationPersonalise = False
                    End Try
                End If

                ' Written back to the caller ByRef, and also used in the decision at the end. The
                ' pane is reached through the command bar named "Custom Animation".
                isVisibleAnimationPane = ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible

                ' Handles along the path from the main frame down to the ribbon's content window.
                ' Each one stays IntPtr.Zero when a step before it fails.
                Dim hwndHost As IntPtr = IntPtr.Zero
                Dim hwndRibbon As IntPtr = IntPtr.Zero
                Dim hwndCommandBar As IntPtr = IntPtr.Zero
                Dim hwndWorkPane As IntPtr = IntPtr.Zero
                Dim hwndPanel As IntPtr = IntPtr.Zero
                Dim hwndPaneViewer As IntPtr = IntPtr.Zero
                Dim hwndTabControl As IntPtr = IntPtr.Zero
                Dim hwndTempTabControl As IntPtr = IntPtr.Zero

                ' Looks for the main frame window by title (the first window's caption followed by
                ' " - PowerPoint") and by class. If the title does not match, the ribbon is never
                ' reached and neither tab is found.
                hwndHost = oDialogBox.findHwndWindow(presentation.Windows.Item(1).Caption & " - PowerPoint", "PPTFrameClass")
                If hwndHost <> IntPtr.Zero Then
                    ' Each lookup searches inside the window found by the step before, so one
                    ' missing level stops the chain and leaves hwndPaneViewer at Zero.
                    hwndRibbon = oDialogBox.findHwndWindowEx(hwndHost, "MsoDockTop", "MsoCommandBarDock")
                    If hwndRibbon <> IntPtr.Zero Then
                        hwndCommandBar = oDialogBox.findHwndWindowEx(hwndRibbon, "Ribbon", "MsoCommandBar")
                        If hwndCommandBar <> IntPtr.Zero Then
                            hwndWorkPane = oDialogBox.findHwndWindowEx(hwndCommandBar, "Ribbon", "MsoWorkPane")
                            If hwndWorkPane <> IntPtr.Zero Then
                                ' Empty window titles: from here on only the class name identifies
                                ' the window.
                                hwndPanel = oDialogBox.findHwndWindowEx(hwndWorkPane, "", "NUIPane")
                                If hwndPanel <> IntPtr.Zero Then
                                    ' Final handle of the chain. UI Automation starts its search
                                    ' from this window.
                                    hwndPaneViewer = oDialogBox.findHwndWindowEx(hwndPanel, "", "NetUIHWND")
                                End If
                            End If
                        End If
                    End If
                End If

                ' UI Automation elements found below the ribbon's window, one level at a time.
                Dim elemPaneViewer As System.Windows.Automation.AutomationElement = Nothing
                Dim elemPane As System.Windows.Automation.AutomationElement = Nothing
                Dim elemTabControl As System.Windows.Automation.AutomationElement = Nothing

                ' FromHandle is called only on a handle that was found, so a failed window chain
                ' skips the whole UI Automation search.
                If hwndPaneViewer <> IntPtr.Zero Then
                    elemPaneViewer = System.Windows.Automation.AutomationElement.FromHandle(hwndPaneViewer)
                End If
                If elemPaneViewer IsNot Nothing Then
                    ' Each GetChildElement call searches only direct children. The structure must
                    ' match exactly: a Pane named "Ribbon", then the tab control inside it, then
                    ' the tab items.
                    elemPane = GetChildElement(elemPaneViewer, System.Windows.Automation.ControlType.Pane, "NetUInetpane", "Ribbon")
                End If
                If elemPane IsNot Nothing Then
                    ' The tab control has no name filter, so the first child of type Tab with that
                    ' class is used.
                    elemTabControl = GetChildElement(elemPane, System.Windows.Automation.ControlType.Tab, "NetUIPanViewer", Nothing)
                End If
                If (elemTabControl IsNot Nothing) Then
                    ' Tab names come from base-string resources and are matched exactly, so they
                    ' must agree with the text shown on the ribbon. tabAnimation is returned ByRef
                    ' and becomes Nothing when the tab is not found.
                    tabAnimation = GetChildElement(elemTabControl, System.Windows.Automation.ControlType.TabItem, "NetUIRibbonTab", resources.GetBaseStringValue("Var_TabAnimation"))
                    ' The Home tab is needed only so it can be selected below, which moves the
                    ' user away from the Animations tab.
                    tabHome = GetChildElement(elemTabControl, System.Windows.Automation.ControlType.TabItem, "NetUIRibbonTab", resources.GetBaseStringValue("Var_TabHome"))

                    If (tabAnimation IsNot Nothing) Then
                        ' Selection state comes from the SelectionItemPattern of the tab. The
                        ' ByRef flag is only ever set to True here, so a False result depends on
                        ' the value the caller passes in.
                        If CType(tabAnimation.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Current.IsSelected Then
                            isTabAnimationSelected = True
                        End If
                    End If
                End If

                ' With animations present, the Animations tab selected and the pane open, the code
                ' selects Home and hides the pane, then returns True. The three True branches
                ' differ only in which of these two actions are needed.
                If isAnimationPersonalise And isTabAnimationSelected And isVisibleAnimationPane And (tabHome IsNot Nothing) Then
                    CType(tabHome.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                    ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = False
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True
                ElseIf isAnimationPersonalise And isTabAnimationSelected And Not isVisibleAnimationPane And (tabHome IsNot Nothing) Then
                    ' Animations tab selected but the pane already hidden: only the Home tab needs
                    ' selecting.
                    CType(tabHome.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern), System.Windows.Automation.SelectionItemPattern).Select()
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True
                ElseIf isAnimationPersonalise And isVisibleAnimationPane Then
                    ' Pane open but the Animations tab not selected, or the Home tab not found:
                    ' the code only hides the pane.
                    ApplicationManager.Application.CommandBars.Item("Custom Animation").Visible = False
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True
                Else
                    ' Reached when there are no animations, or when there are animations but the
                    ' Animations tab is not selected and the pane is hidden. For example
                    ' isAnimationPersonalise = True with no tab selected and the pane closed gives
                    ' False.
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "False")
                    Return False
                End If
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible")
                Throw
            Catch ex As Exception
                Dim oException As New WindowsApplicationException("Une erreur est survenue durant la fonction HasNumberAnimationsVisible du PreTest", ex)
                oException.ErrorNumber = enuExceptionNumber.PreTest_HasNumberAnimationsVisible_Error
                Trace.TraceError("Error : " & oException.ToString())
                Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible")
                Throw oException
            End Try
        End Function

        ''' <summary>
        ''' Public entry point to the child search, used for each level of the ribbon walk above.
        ''' Nothing in a parameter drops that criterion from the search.
        ''' </summary>
        Public Shared Function GetChildElement(ByVal root As System.Windows.Automation.AutomationElement, ByVal ctrlType As System.Windows.Automation.ControlType, ByVal className As String, ByVal name As String) As System.Windows.Automation.AutomationElement
            Return GetFindFirstElement(root, ctrlType, className, name)
        End Function

#End Region

        ''' <summary>
        ''' Finds the first direct child of root that matches every criterion given. Any exception,
        ''' including one from an invalid condition, gives Nothing, so callers cannot tell a search
        ''' error from a missing element.
        ''' </summary>
        Private Shared Function GetFindFirstElement(ByVal root As System.Windows.Automation.AutomationElement, ByVal ctrlType As System.Windows.Automation.ControlType, ByVal className As String, ByVal windowName As String) As System.Windows.Automation.AutomationElement
            Try
                ' Collects one PropertyCondition for each criterion that is not Nothing.
                Dim conditions As New List(Of System.Windows.Automation.Condition)

                ' A control type of Nothing drops that criterion.
                If ctrlType IsNot Nothing Then
                    Dim searchCondition As System.Windows.Automation.Condition = New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ControlTypeProperty, ctrlType)
                    conditions.Add(searchCondition)
                End If
                If className IsNot Nothing Then
                    Dim searchCondition As System.Windows.Automation.Condition = New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.ClassNameProperty, className)
                    conditions.Add(searchCondition)
                End If
                If windowName IsNot Nothing Then
                    Dim searchCondition As System.Windows.Automation.Condition = New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.NameProperty, windowName)
                    conditions.Add(searchCondition)
                End If

                ' AndCondition needs at least two conditions. The calls in this class always pass
                ' a control type and a class name, so that holds. A call with fewer would throw,
                ' and the Catch would return Nothing.
                Dim filterCondition As New System.Windows.Automation.AndCondition(conditions.ToArray())
                ' TreeScope.Children limits the search to direct children, which is why the ribbon
                ' walk goes down one level per call.
                Return root.FindFirst(System.Windows.Automation.TreeScope.Children, filterCondition)
            Catch ex As Exception
                ' Exceptions are not logged or traced here. They simply give Nothing.
                Return Nothing
            End Try
        End Function

    End Class


End Namespace
