' Runs pre-checks against a live PowerPoint instance, reached through
' ApplicationManager.Application, and turns each finding into a ReadyState. Ok lets the caller
' proceed, while ShowDialogAndStartAgain or ShowDialogAndWaitForManualAction carries a
' MessageBoxContent built from ResourceManager strings. The checks are independent shared
' functions with no shared fields. GetPresentation finds the working file and hands it back ByRef,
' and most other checks take that presentation as input; several also return a shape state, custom
' layout, text position or ribbon element ByRef. Shape, tag and count work goes to Tag and
' Tools.Common. GetGraphInformation parses an XML copy of the file, and HasNumberAnimationsVisible
' walks the ribbon with window handles and UI Automation.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Automation
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Constants
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Namespace My.Component

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contains the different pre-tests of the scenarii.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' Numeric codes written to WindowsApplicationException.ErrorNumber in the generic catch
        ''' blocks, so a wrapped failure carries an identifier next to its French message and inner
        ''' exception. The values are plain integers fixed by this class; keep them stable, because
        ''' they leave the class inside the thrown exception and anything reading ErrorNumber sees
        ''' them.
        ''' </summary>
        Friend Enum enuExceptionNumber
            PreTest_commontasks_error = 74532308
            PreTest_finaltasks_error = 74532309
            PreTest_getpresentation_error = 74532310
            PreTest_ispresentationactive_error = 74532311
            PreTest_isnumberparagraphok_error = 74532312
            PreTest_isurbaintheme_error = 74532313
            PreTest_slidesok_error = 74532314
            PreTest_tagok_error = 74532315
            PreTest_numberdesignsok_error = 74532316
            PreTest_tagshapesdesignsok_error = 74532317
            PreTest_tagdesignslayoutsmok_error = 74532318
            PreTest_allparagraphscorrect_error = 74532319
            PreTest_slidelayoutok_error = 74532320
            PreTest_tagshapeok_error = 74532321
            PreTest_isformgrouped_error = 74532322
            PreTest_isformdeleted_error = 74532323
            PreTest_objectdeletedoradded_error = 74532324
            PreTest_morewordsok_error = 74532325
            PreTest_iswordok_error = 74532326
            PreTest_animationvisibleok_error = 74532327
            PreTest_isslidemasterok_error = 74532328
            PreTest_getgraphinformation_error = 74532329
            PreTest_seriesgraph_error = 74532330
            PreTest_newshapeinmask_error = 74532331
            PreTest_istableok_error = 74532332
            PreTest_hasnumberanimationsvisible_error = 74532333
            PreTest_hasdesignname_error = 74532334
            PreTest_isparagraphempty_error = 74531428
        End Enum

#Region "Common tasks"

        ''' <summary>
        ''' Gates the scenario on the host application's state as reported by
        ''' ApplicationManager.IsApplicationAlive. No presentation is inspected here, so it does not
        ''' depend on GetPresentation having run. The resource keys General_Message_AL and
        ''' General_Message_AM select the text for the busy and unexpected cases, with the same
        ''' warning title and icon the other checks use.
        ''' </summary>
        Friend Shared Function CommonTasks(ByVal resources As ResourceManager) As ReadyState
            Dim oMessageBox As MessageBoxContent = Nothing
            Tracehelp.DebutTrace("PreTest", "CommonTasks")

            Try

                ' Three-way mapping: IsBusy waits for the user, Ok passes, and the Case Else takes
                ' every other EnuApplicationSate value. A state added to that enum later therefore
                ' ends up in the restart branch unless it gets its own Case here.
                Select Case ApplicationManager.IsApplicationAlive()
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ' The dialog is only described here and not shown: the MessageBoxContent
                        ' travels inside the returned ReadyState, and whoever receives that result
                        ' decides how to present it.
                        oMessageBox = New MessageBoxContent()
                        oMessageBox.Message = resources.GetStringValue("General_Message_AL")
                        oMessageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        oMessageBox.Buttons = MessageBoxButtons.OK
                        oMessageBox.Icon = MessageBoxIcon.Exclamation

                        Tracehelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        ' Unlike the Case Else branch, a busy application yields
                        ' ShowDialogAndWaitForManualAction, so the result asks the user to act
                        ' instead of restarting the scenario.
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBox)

                    Case ApplicationManager.EnuApplicationSate.Ok
                        Tracehelp.FinTrace("PreTest", "CommonTasks", "Ok")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    Case Else
                        oMessageBox = New MessageBoxContent()
                        oMessageBox.Message = resources.GetStringValue("General_Message_AM")
                        oMessageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        oMessageBox.Buttons = MessageBoxButtons.OK
                        oMessageBox.Icon = MessageBoxIcon.Exclamation

                        Tracehelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)

                End Select

            Catch wEx As WindowsApplicationException
                ' A WindowsApplicationException is rethrown with a bare Throw. This keeps its
                ' original stack trace and whatever ErrorNumber it already carries, instead of
                ' wrapping it a second time. Only the exit trace is written, so the DebutTrace at
                ' entry still gets its matching FinTrace.
                Tracehelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                ' Any other exception is wrapped with this function's code and kept as
                ' InnerException, then logged through Trace.TraceError. The exit trace is written
                ' before the throw, so on every path out of the method a FinTrace follows the
                ' DebutTrace at entry.
                Dim wex1 As New WindowsApplicationException("Une erreur est survenue durant la fonction CommonTasks du PreTest", ex)
                wex1.ErrorNumber = enuExceptionNumber.PreTest_commontasks_error
                Trace.TraceError("Error : " & wex1.ToString())
                Tracehelp.FinTrace("PreTest", "CommonTasks")
                Throw wex1
            End Try
        End Function

#End Region

#Region "Final tasks"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Test called at the end of the preparation of the management.
        ''' </summary>
        ''' <returns><c>ReadyState</c> the status of the mangement.</returns>
        ''' <remarks>
        ''' </remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function FinalTasks(ByVal resources As V1.AssignedUnit.ResourceManager) As ReadyState
            Tracehelp.DebutTrace("PreTest", "FinalTasks")

            Try
                ' No condition is tested, so Ok is the normal outcome. The catch blocks still
                ' follow the shared pattern, so a failure raised while tracing would surface as
                ' PreTest_finaltasks_error or as the original WindowsApplicationException.
                Tracehelp.FinTrace("PreTest", "FinalTasks", "Ok")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction FinalTasks du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_finaltasks_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "FinalTasks")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Check"

#Region "Test in common"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Fonction qui retourne la bonne présentation
        ''' </summary>
        ''' <param name="resources"></param>
        ''' <param name="paths"></param>
        ''' <param name="presentation"></param>
        ''' <param name="presentationName">The name of presentation</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks>Cette fonction retourne la bonne présentation s'il y en a un seul. Si la position de la présentation change mais que le nom reste le même.
        ''' Dans le cas où il y aurait plusieurs présentations identique, il faut dire de supprimer toutes sauf la bonne.</remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function GetPresentation(ByVal resources As V1.AssignedUnit.ResourceManager, ByVal paths As Paths, ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal presentationName As String) As ReadyState
            ' Finds which open presentation is the working file for presentationName and returns
            ' it through the ByRef parameter. On a normal return the caller's incoming value has
            ' been overwritten, and it is Nothing when no open file matches. mb is created up
            ' front but only filled on the failure path.
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "GetPresentation")

            Try
                ' With no open presentations there is nothing to iterate, so the ByRef output is
                ' cleared explicitly. Without this line the caller's incoming object would survive
                ' and be reported as found.
                If ApplicationManager.Application.Presentations.Count = 0 Then
                    presentation = Nothing
                Else
                    With ApplicationManager.Application
                        ' The ByRef parameter doubles as the For Each variable. A match exits with
                        ' that presentation still assigned, and each non-matching pass resets it
                        ' to Nothing. Example: open presentations A (another file) then B (the
                        ' working file) end with B; A alone ends with Nothing. With duplicates,
                        ' the first match in collection order wins.
                        For Each presentation In .Presentations
                            ' Both sides are normalised the same way before comparing. The open
                            ' file's FullName first goes through formatLocalSkyDrivePath, and the
                            ' expected file comes from paths.WorkingFile. Both then pass through
                            ' encodePath and ToLower, so differences in letter case between the
                            ' two paths do not matter.
                            If paths.encodePath(paths.formatLocalSkyDrivePath((presentation.FullName), resources, "")).ToLower = paths.encodePath(paths.WorkingFile(resources, presentationName)).ToLower Then
                                Exit For
                            Else
                                presentation = Nothing
                            End If
                        Next
                    End With
                End If

                ' On ShowDialogAndStartAgain the ByRef presentation is Nothing, so callers should
                ' use it only after an Ok result.
                If presentation Is Nothing Then
                    mb.Message = resources.GetStringValue("General_Message_C")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "GetPresentation", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "GetPresentation", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "GetPresentation")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetPresentation du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_getpresentation_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "GetPresentation")
                Throw WindowsApplicationException
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la présentation active est active.
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsPresentationActive(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "IsPresentationActive")

            Try
                ' Equals on the interop wrappers decides whether the given presentation is the one
                ' the application reports as active. A Nothing presentation makes this call throw,
                ' and the generic catch below wraps that as PreTest_ispresentationactive_error.
                If Not presentation.Equals(ApplicationManager.Application.ActivePresentation) Then
                    mb.Message = resources.GetStringValue("General_Message_A")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsPresentationActive", "ShowDialogAndWaitForManualAction")
                    ' This failure yields ShowDialogAndWaitForManualAction, like the busy case in
                    ' CommonTasks, rather than a restart.
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "IsPresentationActive", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsPresentationActive")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsPresentationActive du PreTest", ex)
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_ispresentationactive_error
                Tracehelp.FinTrace("PreTest", "IsPresentationActive")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "theme"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie le thème de la présentation active.
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function isFacetteTheme(ByVal resources As ResourceManager, ByVal theme As String) As ReadyState
            Dim oTheme As New Tools.OfficeTheme
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "isFacetteTheme")

            Try

                ' Reads TemplateName from the application's ActivePresentation, not from a
                ' passed-in presentation, so the result concerns whichever presentation has focus.
                ' Running IsPresentationActive first ties it to the working file. The comparison
                ' ignores case, e.g. theme "Facette" matches a TemplateName of "FACETTE". A
                ' Nothing theme makes ToLower throw, which is wrapped as
                ' PreTest_isurbaintheme_error.
                If ApplicationManager.Application.ActivePresentation.TemplateName.ToLower() <> theme.ToLower Then
                    mb = New MessageBoxContent
                    mb.Message = resources.GetStringValue("General_Message_F")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "isFacetteTheme", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "isFacetteTheme", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "isFacetteTheme")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction isFacetteTheme du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isurbaintheme_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "isFacetteTheme")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Slide"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie le nombre de slides
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function SlidesOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iStartSlidesCount As Integer) As ReadyState
            Dim tagMyID As New Tag
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "SlidesOk")

            Dim stateSlide = tagMyID.CheckPresentationSlides(presentation, iStartSlidesCount)

            Try
                ' Three flags from Tag.CheckPresentationSlides are consulted, in priority order. A
                ' wrong slide count (TooSlide or LessSlide) returns General_Message_B even when
                ' the order is also wrong. General_Message_E appears only when the count is right
                ' and UnorderedSlide is set. Both lead to a restart.
                If stateSlide.TooSlide = True Or stateSlide.LessSlide = True Then
                    mb.Message = resources.GetStringValue("General_Message_B")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                ElseIf stateSlide.UnorderedSlide = True Then
                    mb.Message = resources.GetStringValue("General_Message_E")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "SlidesOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "SlidesOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SlidesOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction SlidesOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_slidesok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "SlidesOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Tag"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la présentation contient des tags
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function TagOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "TagOk")

            Try
                ' Any tag at all satisfies this check, because tag names and values are not
                ' examined. A presentation carrying one unrelated tag passes, and only Tags.Count
                ' = 0 fails.
                If presentation.Tags.Count = 0 Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "TagOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "TagOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_tagok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "TagOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Designs"

#Region "Number"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie le nombre de Designs
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function NumberDesignsOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal nNumDesign As Integer) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "NumberDesignsOk")

            Try
                ' Exact equality is required: with nNumDesign = 2, a presentation holding one
                ' design fails just as one holding three designs does. The warning reuses the
                ' General_Message_D text from the tag check.
                If presentation.Designs.Count <> nNumDesign Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "NumberDesignsOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "NumberDesignsOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction NumberDesignsOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_numberdesignsok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "NumberDesignsOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Design"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la présentation a le design voulu.
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function hasDesignName(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal nameDesign As String, Optional ByRef numDesign As Integer = 0) As ReadyState
            Dim mb As New MessageBoxContent
            Dim bHasDesign As Boolean = False
            Tracehelp.DebutTrace("PreTest", "hasDesignName")

            Try
                ' Designs is 1-based. The loop stops at the first case-insensitive name match and
                ' stores its index in numDesign. Example: designs "Alpha", "Beta", "Beta" with
                ' nameDesign "BETA" give numDesign = 2. When nothing matches, numDesign keeps the
                ' value the caller passed, which is 0 when the argument is omitted.
                For i As Integer = 1 To presentation.Designs.Count
                    If presentation.Designs(i).Name.ToLower() = nameDesign.ToLower Then
                        bHasDesign = True
                        numDesign = i
                        Exit For
                    End If
                Next

                If bHasDesign = False Then

                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "hasDesignName", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "hasDesignName", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "hasDesignName")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction hasDesignName du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_hasdesignname_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "hasDesignName")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Seek shape"

#Region "Shape"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si toutes les formes pour les design sont présentes
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function TagShapesDesignsOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iShapeCount As Integer) As ReadyState
            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Dim iShapeLayoutCount As Integer = 0
            Tracehelp.DebutTrace("PreTest", "TagShapesDesignsOk")

            Try

                ' The whole decision goes to Tag.CheckDesignSM, called with iShapeCount and a
                ' literal 0 as its third argument. Only the SlideMasterOk flag of its result is
                ' read; any other fields it returns are ignored here.
                If tagMyID.CheckDesignSM(presentation, iShapeCount, 0).SlideMasterOk = False Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagShapesDesignsOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_tagshapesdesignsok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "TagShapesDesignsOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "SlideMaster/Layout"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si toutes les formes pour les design sont présentes
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="iNumMaster">Numéro du master par send</param>
        ''' <param name="NumberLayout">Numéro de forme du layout attendu dans le slidemaster</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function TagDesignsLayoutSMOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal iNumMaster As Integer = 0, Optional ByVal NumberLayout As Integer = 0) As ReadyState
            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Tracehelp.DebutTrace("PreTest", "TagDesignsLayoutSMOk")

            Try

                ' Same structure as TagShapesDesignsOk but through CheckDesignLayoutSM, which also
                ' receives resources. iNumMaster and NumberLayout default to 0 when omitted and
                ' are passed on unchanged, so what 0 means is decided inside CheckDesignLayoutSM.
                If tagMyID.CheckDesignLayoutSM(resources, presentation, iNumMaster, NumberLayout).SlideMasterOk = False Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagDesignsLayoutSMOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_tagdesignslayoutsmok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "TagDesignsLayoutSMOk")
                Throw WindowsApplicationException
            End Try
        End Function


#End Region

#End Region

#End Region

#Region "IsLayoutSlideOK"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la slide a la disposition attendue
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function SlideLayoutOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal oLayout As Microsoft.Office.Interop.PowerPoint.PpSlideLayout) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "SlideLayoutOk")

            Try
                ' Slides is 1-based. An iSlide outside 1..Slides.Count makes the COM access throw,
                ' which ends as PreTest_slidelayoutok_error rather than a layout warning. The test
                ' compares the slide's PpSlideLayout value, so two different custom layouts that
                ' report the same PpSlideLayout count as equal.
                If presentation.Slides(iSlide).Layout <> oLayout Then
                    mb.Message = resources.GetStringValue("General_Message_N")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "SlideLayoutOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "SlideLayoutOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction SlideLayoutOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_slidelayoutok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "SlideLayoutOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Shape exist"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la forme a été ajoutée à la présentation en cours
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="numSlide">numéro de la slide</param>
        ''' <param name="textTag">Text du tag de la forme</param>
        ''' <param name="returnShape">Retourne la forme trouvée</param>
        ''' <param name="isTextEmpty">Permet de vérifier si le text de la forme est vide (optionnel)</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function TagShapeOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                          ByVal numSlide As Integer, ByVal textTag As String, ByRef returnShape As Tag.ShapeState, _
                                          Optional ByVal isTextEmpty As Boolean = False) As ReadyState

            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Dim textFrame As Microsoft.Office.Interop.PowerPoint.TextFrame = Nothing
            Tracehelp.DebutTrace("PreTest", "TagShapeOk")

            'Rechercher la forme
            returnShape = tagMyID.CheckPresentationShape(presentation, numSlide, textTag, False)

            Try
                ' The warning is filled before any test because both failure branches below return
                ' the same content. On success it is simply not used.
                mb.Message = resources.GetStringValue("General_Message_D")
                mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mb.Buttons = MessageBoxButtons.OK
                mb.Icon = MessageBoxIcon.Exclamation

                Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                ' When the Tag lookup reports LessShape, the check fails at once; otherwise the
                ' shape at returnShape.ShapeIndex on slide numSlide is read directly. The ByRef
                ' returnShape was already set by the lookup above, so the caller receives the
                ' lookup result even when this check fails.
                If returnShape.LessShape = True Then
                    Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                ElseIf returnShape.LessShape = False Then
                    ' ShapeIndex is used against the slide's top-level Shapes collection. The text
                    ' frame is fetched whether or not isTextEmpty is set, so a failure to read it
                    ' ends as PreTest_tagshapeok_error in both modes.
                    textFrame = presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).TextFrame
                    If isTextEmpty = True Then
                        ' Text is judged only when isTextEmpty is True, and whitespace-only text
                        ' counts as empty. For example, "   " trims to String.Empty and fails,
                        ' while " a " trims to "a" and passes.
                        If textFrame.TextRange.Text.ToString.Trim = String.Empty Then
                            Tracehelp.FinTrace("PreTest", "TagShapeOk", "ShowDialogAndStartAgain")
                            Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                        End If
                    End If
                End If

                Tracehelp.FinTrace("PreTest", "TagShapeOk", "Ok")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "TagShapeOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction TagShapeOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_tagshapeok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "TagShapeOk")
                Throw WindowsApplicationException
            Finally
                ' Clearing these locals only drops managed references. It does not call
                ' Marshal.ReleaseComObject, so the underlying COM objects are released when the
                ' runtime finalizes their wrappers. The same applies to the other Finally blocks
                ' in this class.
                tagMyID = Nothing
                textFrame = Nothing
            End Try
        End Function

#End Region

#Region "paragraph"

#Region "IsNumberparagraphOK"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si le nombre de paragraphs 
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsNumberparagraphOK(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                                   ByVal iSlide As Integer, ByVal iShape As Integer, _
                                                   ByVal iInitPar As Integer) As ReadyState

            Dim mb As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsNumberparagraphOK")

            ' Tools.Common.CountParagraphs addresses the shape by slide and shape index, and its
            ' result must equal iInitPar exactly. One paragraph too many fails just as one too few
            ' does.
            Try
                'Vérifie s'il y a le nombre de paragraphs correct
                If oCommon.CountParagraphs(presentation, iSlide, iShape) <> iInitPar Then
                    ' The #1 placeholder in the resource text is replaced with the slide number,
                    ' so with iSlide = 3 the message names slide 3.
                    mb.Message = resources.GetStringValue("General_Message_K").Replace("#1", iSlide.ToString)
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else 'ok

                    Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsNumberparagraphOK du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isnumberparagraphok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsNumberparagraphOK")
                Throw WindowsApplicationException

            Finally
                oCommon = Nothing
            End Try
        End Function

#End Region

#Region "IsParagraphEmpty"

        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Permet de vérifier si le texte du tag est vide
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' ----------------------------------------------------------------------------
        Friend Shared Function IsParagraphEmpty(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                                    ByVal iSlide As Integer, ByVal iShape As Integer, _
                                                    ByVal iInitPar As Integer) As ReadyState
            Dim mb As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim bTextEmpty As Boolean = False
            Tracehelp.DebutTrace("PreTest", "IsParagraphEmpty")

            Try
                ' Both HasTextFrame and HasText must be msoTrue before any paragraph is read. A
                ' shape without a text frame, or with a frame holding no text, skips the loop
                ' entirely and therefore returns Ok. AndAlso keeps TextFrame from being read when
                ' there is no frame.
                If presentation.Slides(iSlide).Shapes(iShape).HasTextFrame = MsoTriState.msoTrue AndAlso presentation.Slides(iSlide).Shapes(iShape).TextFrame.HasText = MsoTriState.msoTrue Then
                    'Récupérer tous les paragraphs
                    For j As Integer = 1 To iInitPar Step 1
                        ' Paragraphs j = 1..iInitPar are all visited with no early exit, and a
                        ' single blank one sets the flag. Example: iInitPar = 3 with paragraphs
                        ' "A", "  ", "C" leaves the second paragraph empty after Trim, so the
                        ' check fails.
                        If presentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs(j, -1).Text.Trim() = "" Then
                            bTextEmpty = True
                        End If
                    Next
                End If

                'retourne l'erreur s'il y a un textFrame vide
                If bTextEmpty = True Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsParagraphEmpty", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "IsParagraphEmpty", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsParagraphEmpty")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsParagraphEmpty du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isparagraphempty_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsParagraphEmpty")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#End Region

#Region "Test spec"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie tous les paragraphs
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function AllParagraphsCorrect(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As ReadyState
            Dim mb As New MessageBoxContent

            Dim bHaveAllParagraphs As Boolean = True
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "AllParagraphsCorrect")

            Try
                ' With no slides the For loop does not run, bHaveAllParagraphs stays True, and the
                ' check returns Ok. Otherwise every slide is examined, and the flag can only move
                ' from True to False, so a later slide cannot undo an earlier failure.
                Dim iSlide As Integer

                'on check si il y a toutes les conditions nécessaires
                '1ère slide : titre (1 paragraph) + texte (1 paragraph)
                '2ème slide : titre (1 paragraph) + texte (4 paragraphs)
                '3ème slide : titre (1 paragraph) + texte (7 paragraphs)
                '4ème slide : titre (1 paragraph) + texte (8 paragraphs)
                For iSlide = 1 To presentation.Slides.Count Step 1
                    ' Or evaluates both sides, so Shapes(2) is read even when shape 1 has already
                    ' failed the test. Every slide must therefore hold at least two shapes; a
                    ' slide with fewer makes this access throw, and the check ends as
                    ' PreTest_allparagraphscorrect_error instead of a warning.
                    If presentation.Slides(iSlide).Shapes(1).HasTextFrame = MsoTriState.msoFalse Or presentation.Slides(iSlide).Shapes(2).HasTextFrame = MsoTriState.msoFalse Then
                        bHaveAllParagraphs = False
                    End If

                    'Titre
                    If oCommon.CountParagraphs(presentation, iSlide, 1) <> 1 Then
                        bHaveAllParagraphs = False
                    End If

                    ' Slides 4 and beyond share the Case Else target of 8. Example: a five-slide
                    ' deck needs 1, 4, 7, 8 and 8 paragraphs in shape 2, plus exactly one
                    ' paragraph in shape 1 on every slide. A single mismatch anywhere yields
                    ' General_Message_K1.
                    Select Case iSlide
                        Case 1
                            'texte
                            If oCommon.CountParagraphs(presentation, iSlide, 2) <> 1 Then
                                bHaveAllParagraphs = False
                            End If
                        Case 2
                            'texte
                            If oCommon.CountParagraphs(presentation, iSlide, 2) <> 4 Then
                                bHaveAllParagraphs = False
                            End If
                        Case 3
                            'texte
                            If oCommon.CountParagraphs(presentation, iSlide, 2) <> 7 Then
                                bHaveAllParagraphs = False
                            End If
                        Case Else
                            'texte
                            If oCommon.CountParagraphs(presentation, iSlide, 2) <> 8 Then
                                bHaveAllParagraphs = False
                            End If
                    End Select
                Next

                'retourne False si les paragraphs ne correspondent pas
                If bHaveAllParagraphs = False Then

                    mb.Message = resources.GetStringValue("General_Message_K1")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else

                    Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw
            Catch ex As Exception
                Dim wex1 As New WindowsApplicationException("Une erreur est survenue durant la fonction AllParagraphsCorrect du PreTest", ex)
                wex1.ErrorNumber = enuExceptionNumber.PreTest_allparagraphscorrect_error
                Trace.TraceError("Error : " & wex1.ToString())
                Tracehelp.FinTrace("PreTest", "AllParagraphsCorrect")
                Throw wex1
            Finally
                oCommon = Nothing
            End Try
        End Function

#End Region

#Region "Shape"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la forme fait parti d'un groupe
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="numSlide">numéro de la slide</param>
        ''' <param name="returnShape">Retourne la forme trouvée</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsFormGrouped(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                             ByVal numSlide As Integer, ByVal returnShape As Tag.ShapeState) As ReadyState

            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "IsFormGrouped")

            Try
                ' The decision rests only on ShapeLevel of a ShapeState obtained earlier, such as
                ' the one TagShapeOk returns ByRef. A level above 0 fails with General_Message_Z,
                ' and 0 or below passes.
                If returnShape.ShapeLevel > 0 Then

                    mb.Message = resources.GetStringValue("General_Message_Z")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsFormGrouped", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "IsFormGrouped", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsFormGrouped")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsFormGrouped du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isformgrouped_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsFormGrouped")
                Throw WindowsApplicationException
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la forme a été bien supprimée
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="iSlide">numéro de la slide</param>
        ''' <param name="oReturn">Retourne la forme trouvée</param>
        ''' <param name="oTypeForm">Permet de vérifier le type de forme (Optionnel)</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsFormDeleted(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                             ByVal iSlide As Integer, ByVal oReturn As Tag.ShapeState, Optional ByVal oTypeForm As Microsoft.Office.Core.MsoAutoShapeType = 0) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "IsFormDeleted")

            Try
                mb.Message = resources.GetStringValue("General_Message_D")
                mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mb.Buttons = MessageBoxButtons.OK
                mb.Icon = MessageBoxIcon.Exclamation

                'Rechercher si la forme existe
                If oReturn.LessShape = True Then
                    Tracehelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                ElseIf oTypeForm <> 0 Then
                    If presentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).Type <> MsoShapeType.msoGroup Then
                        If presentation.Slides(iSlide).Shapes(oReturn.ShapeIndex).AutoShapeType <> oTypeForm Then
                            Tracehelp.FinTrace("PreTest", "IsFormDeleted", "ShowDialogAndStartAgain")
                            Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                        End If
                    End If

                End If
                Tracehelp.FinTrace("PreTest", "IsFormDeleted", "Ok")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsFormDeleted")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsFormDeleted du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isformdeleted_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsFormDeleted")
                Throw WindowsApplicationException
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si la forme a été bien copiée
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="iSlide">numéro de la slide</param>
        ''' <param name="name"></param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsFormCopied(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                            ByVal iSlide As Integer, ByVal name As String) As ReadyState
            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Tracehelp.DebutTrace("PreTest", "IsFormCopied")

            ' Fails only when CountTagShape finds more than one shape for name on iSlide, with
            ' Nothing passed as its fourth argument. A count of 0 or 1 returns Ok, so this check
            ' does not report a missing shape.
            Try
                'Rechercher si la forme existe et bien copiée
                If tagMyID.CountTagShape(presentation, iSlide, name, Nothing) > 1 Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsFormCopied", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else

                    Tracehelp.FinTrace("PreTest", "IsFormCopied", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsFormCopied")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsFormCopied du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_isformdeleted_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsFormCopied")
                Throw WindowsApplicationException
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si nombre d'images est bien ajouté ou supprimé
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="iNumSlide">numéro de la slide</param>
        ''' <param name="sFrameName">Nom du tag forme</param>
        ''' <param name="bGroup">Indique si c'est un graphique fait parti d'un groupe</param>
        ''' <param name="initialNumberObject">Indique le nombre d'images initialement dans la slide avant suppression ou ajout</param>
        ''' <param name="sObjectName">Nom de type d'image</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function ObjectDeletedOrAdded(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                                ByVal iNumSlide As Integer, ByVal sFrameName As String, ByVal bGroup As Boolean, _
                                                ByVal initialNumberObject As Integer, ByVal sObjectName As String) As ReadyState
            Dim mb As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim oGraphCount As List(Of Tools.Common.GraphResult) = Nothing
            Dim oTag As New Tag
            Tracehelp.DebutTrace("PreTest", "ObjectDeletedOrAdded")

            ' The Case values are resource strings read through GetBaseStringValue at run time and
            ' lowered, so sObjectName matches them case-insensitively. The first matching resource
            ' picks which Tools.Common counter runs, and each counter is given -1 as its second
            ' argument.
            Try
                'Vérifie le bon nombre de graphiques
                Select Case sObjectName.ToLower()
                    Case resources.GetBaseStringValue("Var_ObjectName1").ToLower 'Graph
                        oGraphCount = oCommon.GetGraphCount(presentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName2").ToLower 'Tableau
                        oGraphCount = oCommon.GetTableCount(presentation, -1)
                    Case resources.GetBaseStringValue("Var_ObjectName3").ToLower 'SmartArt
                        oGraphCount = oCommon.GetSmartArtCount(presentation, -1)
                End Select

                ' Either condition fails the check: the counter's list length differs from
                ' initialNumberObject, or CheckPresentationShape does not report ShapeFound for
                ' sFrameName on iNumSlide (bGroup is passed through). Or evaluates both, so the
                ' shape lookup always runs. Example: with initialNumberObject = 2, GetTableCount
                ' returning three entries fails even when the frame is found.
                If oGraphCount.Count <> initialNumberObject Or Not oTag.CheckPresentationShape(presentation, iNumSlide, sFrameName, bGroup).ShapeFound = True Then
                    ' #1 is replaced with sObjectName exactly as the caller wrote it, not with the
                    ' lowered form used for matching.
                    mb.Message = resources.GetStringValue("General_Message_L").Replace("#1", sObjectName)
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction ObjectDeletedOrAdded du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_objectdeletedoradded_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "ObjectDeletedOrAdded")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "Text"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si plus d'un mot est trouvé
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="iSlide">numéro de la slide</param>
        ''' <param name="iShape">iShape de la forme</param>
        ''' <param name="sText">Text</param>
        ''' <param name="iCountWord">Nombre min de mots trouvés</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function MoreWordsOK(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                           ByVal iSlide As Integer, ByVal iShape As Integer, _
                                           ByVal sText As String, ByVal iCountWord As Integer) As ReadyState
            Dim mb As New MessageBoxContent
            Dim oTextrange As Microsoft.Office.Core.TextRange2 = Nothing
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "MoreWordsOK")

            Try
                ' TextFrame2.TextRange yields an Office TextRange2, the type taken by
                ' Tools.Common's word search functions. The rest of this class uses PowerPoint's
                ' own TextFrame.TextRange instead.
                oTextrange = presentation.Slides(iSlide).Shapes(iShape).TextFrame2.TextRange

                ' FindMoreWords may be called twice with identical arguments. A result above 1
                ' fails; otherwise the second call runs and a result of 0 fails. A result of 1
                ' passes, and so would a negative value. Example outcomes: 0 fails, 1 passes, 2
                ' fails.
                If oCommon.FindMoreWords(oTextrange, sText, iCountWord) > 1 Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                ElseIf oCommon.FindMoreWords(oTextrange, sText, iCountWord) = 0 Then
                    'retourne erreur si 0 mots trouvés
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "MoreWordsOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "MoreWordsOK", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "MoreWordsOK")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction MoreWordsOK du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_morewordsok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "MoreWordsOK")
                Throw WindowsApplicationException
            Finally
                oTextrange = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si le mot a été bien trouvé
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <param name="numSlide">numéro de la slide</param>
        ''' <param name="numShape">iShape de la forme</param>
        ''' <param name="numParagraph">iParagraph de la forme</param>
        ''' <param name="text">Text du mot</param>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsWordOK(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                        ByVal numSlide As Integer, ByVal numShape As Integer, ByVal numParagraph As Integer, _
                                        ByVal text As String, ByRef iPos As Integer) As ReadyState

            Dim mb As New MessageBoxContent
            Dim oTextrange As Microsoft.Office.Core.TextRange2 = Nothing
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsWordOK")

            Try
                oTextrange = presentation.Slides(numSlide).Shapes(numShape).TextFrame2.TextRange

                ' FindText runs with False as its third argument. More than one hit fails before
                ' any position is computed, and in that case iPos keeps whatever value the caller
                ' passed in.
                If oCommon.FindText(oTextrange, text, False) > 1 Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    ' The position of text within paragraph numParagraph goes back to the caller
                    ' through iPos, and 0 counts as a failure. A FindText count of 0 is not
                    ' rejected by the test above, so such a case still reaches this lookup and
                    ' passes only if iPos is non-zero.
                    iPos = oCommon.GetTextPosition(oTextrange, numParagraph, text, 1)

                    If iPos = 0 Then
                        mb.Message = resources.GetStringValue("General_Message_D")
                        mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = MessageBoxButtons.OK
                        mb.Icon = MessageBoxIcon.Exclamation

                        Tracehelp.FinTrace("PreTest", "IsWordOK", "ShowDialogAndStartAgain")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    Else
                        Tracehelp.FinTrace("PreTest", "IsWordOK", "Ok")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsWordOK")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsWordOK du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_iswordok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsWordOK")
                Throw WindowsApplicationException
            Finally
                oTextrange = Nothing
                oCommon = Nothing
            End Try
        End Function

#End Region

#End Region

#Region "Nature Animations"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si l'animation est visible dans le volet animation
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function AnimationVisibleOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As ReadyState
            Dim oMessageBox = New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "AnimationVisibleOk")
            Try

                ' Only an explicit msoFalse fails; msoTrue or any other tri-state value passes.
                ' Like IsPresentationActive, the failure waits for manual action instead of
                ' restarting.
                If presentation.SlideShowSettings.ShowWithAnimation = MsoTriState.msoFalse Then
                    oMessageBox.Message = resources.GetStringValue("General_Message_M")
                    oMessageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    oMessageBox.Buttons = MessageBoxButtons.OK
                    oMessageBox.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "AnimationVisibleOk", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBox)
                Else
                    Tracehelp.FinTrace("PreTest", "AnimationVisibleOk", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction AnimationVisibleOk du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_animationvisibleok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "AnimationVisibleOk")
                Throw WindowsApplicationException
            End Try
        End Function

#End Region

#Region "IsSlide"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si toutes les formes pour les design sont présentes
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsSlideMasterOK(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                               ByVal countShapeD As Integer, ByVal numSlide As Integer, ByRef customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, _
                                               Optional ByVal shapeLayout As Integer = 0, Optional ByVal numMaster As Integer = 1) As ReadyState

            ' This overload and the next differ in their fifth parameter: here it is the ByRef
            ' CustomLayout, while the next takes the paragraph count there and the CustomLayout
            ' sixth, so the argument types select the overload. This one also accepts numMaster,
            ' and defaults shapeLayout to 0 and numMaster to 1.
            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsSlideMasterOK")

            Try
                mb.Message = resources.GetStringValue("General_Message_N")
                mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mb.Buttons = MessageBoxButtons.OK
                mb.Icon = MessageBoxIcon.Exclamation

                'Vérifie que les formes du design soient bonnes
                If tagMyID.CheckDesignSM(presentation, countShapeD, 0).SlideMasterOk = False Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                End If

                ' The slide's custom layout name and numMaster are handed to
                ' GetMasterCustomLayout, and the layout it returns is stored in the ByRef
                ' customLayout before being checked. When the design check above fails first, this
                ' line is not reached and the caller's customLayout is left untouched.
                customLayout = oCommon.GetMasterCustomLayout(CType(presentation.Slides(numSlide).CustomLayout.Name, String), presentation, numMaster)
                ' CheckPresentationSlideMasterLayout receives that layout and shapeLayout. When
                ' shapeLayout is omitted, 0 is passed through and that method decides what it
                ' means.
                If tagMyID.CheckPresentationSlideMasterLayout(customLayout, shapeLayout) = False Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsSlideMasterOK du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_iswordok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw WindowsApplicationException
            Finally
                tagMyID = Nothing
                oCommon = Nothing
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si toutes les formes pour les design sont présentes
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function IsSlideMasterOK(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, _
                                               ByVal iShapeCount As Integer, ByVal iSlide As Integer, _
                                               ByVal iParagraph As Integer, ByRef oCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, _
                                               ByVal iShapeLayout As Integer) As ReadyState

            ' Extends the check above with a paragraph count test, and takes no master number: the
            ' layout lookup below is fixed to master 1.
            Dim mb As New MessageBoxContent
            Dim tagMyID As New Tag
            Dim oCommon As New Tools.Common
            Tracehelp.DebutTrace("PreTest", "IsSlideMasterOK")

            Try
                mb.Message = resources.GetStringValue("General_Message_N")
                mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mb.Buttons = MessageBoxButtons.OK
                mb.Icon = MessageBoxIcon.Exclamation

                'Vérifie que les formes du slide master soient bonnes
                If tagMyID.CheckDesignSM(presentation, iShapeCount, 0).SlideMasterOk = False Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                End If

                'Vérifie que le layout soit bon
                oCustomLayout = oCommon.GetMasterCustomLayout(CType(presentation.Slides(iSlide).CustomLayout.Name, String), presentation, 1)
                ' Order matters here: oCustomLayout must be assigned and accepted by
                ' CheckPresentationSlideMasterLayout before the paragraph test below reads its
                ' Shapes(2).
                If tagMyID.CheckPresentationSlideMasterLayout(oCustomLayout, iShapeLayout) = False Then
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                End If

                'Vérifie qu'il y ait le bon nombre de paragraphs
                If oCustomLayout.Shapes(2).TextFrame.TextRange.Paragraphs(-1, -1).Count <> iParagraph Or presentation.SlideMaster.TextStyles(Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppBodyStyle).TextFrame.TextRange.Paragraphs(-1, -1).Count <> iParagraph Then
                    ' Reached when either count differs from iParagraph: the paragraphs of shape 2
                    ' on the found layout, or those of the master's body text style. Both
                    ' Paragraphs(-1, -1) calls pass the default arguments, so each covers the
                    ' whole text range. Example: iParagraph = 5 with 5 layout paragraphs but 4 in
                    ' the body style still fails.
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                Else
                    Tracehelp.FinTrace("PreTest", "IsSlideMasterOK", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction IsSlideMasterOK du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_iswordok_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "IsSlideMasterOK")
                Throw WindowsApplicationException
            Finally
                tagMyID = Nothing
                oCommon = Nothing
            End Try
        End Function

#End Region

#Region "Graph"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie s'il y a une série dans le graphique
        ''' </summary>
        ''' <param name="resources">Réssources</param>
        ''' <param name="presentation">Présentation en cours</param>
        ''' <returns>Show a dialog box and start again if there is no series in the graph.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function SeriesGraph(ByVal resources As V1.AssignedUnit.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Paths As Paths) As ReadyState
            Dim mb As New MessageBoxContent
            Tracehelp.DebutTrace("PreTest", "SeriesGraph")

            Try
                ' GetGraphInformation saves and parses an entire XML copy of the presentation, and
                ' this check uses only its DataSeriesCount. A count of 0 fails, which also covers
                ' a file without the chart part, since the count then stays at its default.
                If GetGraphInformation(resources, presentation, Paths).DataSeriesCount = 0 Then
                    mb.Message = resources.GetStringValue("General_Message_D")
                    mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = MessageBoxButtons.OK
                    mb.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "SeriesGraph", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                End If
                Tracehelp.FinTrace("PreTest", "SeriesGraph", "Ok")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "SeriesGraph")
                Throw
            Catch ex As Exception
                Dim wex1 As New WindowsApplicationException("Une erreur est survenue durant la fonction SeriesGraph du PreTest", ex)
                wex1.ErrorNumber = enuExceptionNumber.PreTest_seriesgraph_error
                Trace.TraceError("Error : " & wex1.ToString())
                Tracehelp.FinTrace("PreTest", "SeriesGraph")
                Throw wex1
            End Try
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Récupère les informations sur le graphique.
        ''' </summary>
        ''' <returns>PreTest.GraphInformation</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetGraphInformation(ByVal resources As V1.AssignedUnit.ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal Paths As Paths) As GraphInformation
            ' Reads chart details by saving an XML copy of the presentation to disk and parsing
            ' it, rather than by querying the chart through the object model. Within this class
            ' its only caller is SeriesGraph.
            Dim xml As New Xml.XmlDocument
            Dim xpathNsmgr As Xml.XmlNamespaceManager = Nothing
            Dim xpathNav As Xml.XPath.XPathNodeIterator = Nothing
            Dim xpathNavPlotarea As Xml.XPath.XPathNodeIterator = Nothing
            ' Paths(resources) calls the default member of the Paths object to obtain a folder.
            ' The copy goes to PowerPoint.xml in that folder, so successive calls reuse the same
            ' file name.
            Dim workingFile As String = System.IO.Path.Combine(Paths(resources), "PowerPoint.xml")
            Dim OReturnInfo As New GraphInformation()
            Tracehelp.DebutTrace("PreTest", "GetGraphInformation")

            Try
                'Enregistre le XML
                presentation.SaveCopyAs(workingFile, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsXMLPresentation, MsoTriState.msoTriStateMixed)
                xml.Load(workingFile)

                'Initialisation
                xpathNsmgr = New System.Xml.XmlNamespaceManager(xml.NameTable)
                ' The pkg prefix is bound to whatever namespace the root element declares, so the
                ' queries below do not hard-code the package namespace URI.
                xpathNsmgr.AddNamespace("pkg", xml.DocumentElement.NamespaceURI)

                'Récupèration du graphique
                xpathNav = xml.CreateNavigator().Select("/pkg:package/pkg:part[@pkg:name='/ppt/charts/chart1.xml']/pkg:xmlData", xpathNsmgr)

                'Récupère tous les informations.
                If xpathNav.MoveNext() Then
                    ' Only the part named /ppt/charts/chart1.xml is queried; without it, every
                    ' field keeps its default (GraphType Nothing, DataSeriesCount 0). MoveToChild
                    ' moves the navigator returned by Current onto the first element inside
                    ' pkg:xmlData. The following lines read Current again and rely on that move
                    ' being visible through it.
                    xpathNav.Current().MoveToChild(System.Xml.XPath.XPathNodeType.Element)
                    ' The c prefix is resolved from the namespaces in scope at that element and
                    ' registered under the same prefix, which the c:chart/c:plotArea query
                    ' requires.
                    xpathNsmgr.AddNamespace("c", xpathNav.Current.GetNamespace("c"))

                    xpathNavPlotarea = xpathNav.Current.Select("c:chart/c:plotArea", xpathNsmgr)
                    If xpathNavPlotarea.MoveNext = True Then
                        ' ReadSubtree gives a reader limited to plotArea and its descendants, so
                        ' the loop below stops at the end of plotArea rather than reading the rest
                        ' of the document.
                        Dim xreader As Xml.XmlReader = xpathNavPlotarea.Current.ReadSubtree

                        If xreader.Read() = True Then
                            xreader.Read()
                            xreader.Read()
                            ' After three Reads the reader sits on the third node of the subtree.
                            ' Example: for <c:plotArea><c:layout/><c:barChart>…, the Reads land on
                            ' plotArea, layout and barChart, so GraphType becomes "barChart". The
                            ' value therefore depends on the node order inside plotArea.
                            OReturnInfo.GraphType = xreader.LocalName

                            'Récupère l'information du nombre de séries
                            Do
                                ' The Do body runs first on the node just used for GraphType, then
                                ' on each following node until Read returns False at the end of
                                ' the subtree. Names are compared as qualified names, so these
                                ' tests match only when the file uses the c prefix.
                                If xreader.Name = "c:grouping" And xreader.NodeType = System.Xml.XmlNodeType.Element Then
                                    If xreader.HasAttributes = True Then
                                        ' GetAttribute(0) takes the first attribute of c:grouping.
                                        ' If several grouping elements appear, the last one seen
                                        ' wins.
                                        OReturnInfo.SsGraphType = xreader.GetAttribute(0)
                                    End If
                                End If

                                If xreader.Name = "c:ser" And xreader.NodeType = System.Xml.XmlNodeType.Element Then
                                    ' Each c:ser start element adds one; for example, a chart with
                                    ' two series gives DataSeriesCount = 2. End tags are excluded
                                    ' by the NodeType test.
                                    OReturnInfo.DataSeriesCount += 1
                                End If
                            Loop Until xreader.Read() = False
                        End If
                    End If
                End If

                Tracehelp.FinTrace("PreTest", "GetGraphInformation", "oReturnInfo")
                Return OReturnInfo
            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "GetGraphInformation")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction GetGraphInformation du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_getgraphinformation_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "GetGraphInformation")
                Throw WindowsApplicationException
            Finally
                xml = Nothing
                xpathNsmgr = Nothing
                xpathNav = Nothing
                xpathNavPlotarea = Nothing
            End Try
        End Function

#End Region

#Region "New shape in Schéma"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Permet de vérifier si on peut ajouter de nouvelles formes sur le schéma
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function NewShapeInMask(ByVal resources As ResourceManager, _
                                       ByVal nNumMaster As Integer, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, _
                                       Optional ByVal iShapeDM As Integer = 0, Optional ByVal iShapeDispo As Integer = 0) As ReadyState
            ' Requires every shape on design nNumMaster's slide master and on the layout used by
            ' slide iSlide to carry an "Identite" tag, and can then cap how many shapes each
            ' holds.
            Dim mb As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim oCustomlayout As Microsoft.Office.Interop.PowerPoint.CustomLayout
            Dim iShapeMaskCount As Integer = 0
            Tracehelp.DebutTrace("PreTest", "NewShapeInMask")

            Try
                mb.Message = resources.GetStringValue("General_Message_N")
                mb.Title = resources.GetStringValue("MessageBox_Title_Warning")
                mb.Buttons = MessageBoxButtons.OK
                mb.Icon = MessageBoxIcon.Exclamation
                'On vérifie d'abord qu'une forme soue est ajoutée dans le Schéma.
                'si le Schéma contient une forme [Identité] non tagguée > erreur 
                Dim iCountShape As Integer = presentation.Designs(nNumMaster).SlideMaster.Shapes.Count
                ' Master shapes are scanned in order, and the first one whose "Identite" tag reads
                ' as empty fails immediately. When the loop completes, iShapeMaskCount equals the
                ' master's shape count, since it grows by one for each tagged shape.
                For iShape As Integer = 1 To iCountShape
                    'ON vérifie s'il y a une nouvelle forme ajoutée dans le slideMaster 
                    If presentation.Designs(nNumMaster).SlideMaster.Shapes(iShape).Tags.Item("Identite") = "" Then
                        Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    Else
                        'on compte le nombre de formes originales contenus dans le master (les formes du hors slides)
                        iShapeMaskCount += 1
                    End If
                Next

                ' The layout is found from slide iSlide's custom layout name within master
                ' nNumMaster, the same kind of lookup IsSlideMasterOK performs.
                oCustomlayout = oCommon.GetMasterCustomLayout(CType(presentation.Slides(iSlide).CustomLayout.Name, String), presentation, nNumMaster)

                ' Layout shapes follow the same rule: any shape on that layout with an empty
                ' "Identite" tag fails before the count limits are considered.
                For iCL As Integer = 1 To oCustomlayout.Shapes.Count
                    If oCustomlayout.Shapes(iCL).Tags.Item("Identite") = "" Then
                        Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    End If
                Next

                'On vérifie en suite s'il y a trop de formes dans le schéma maître ou ds le schéma de disposition
                If (iShapeDM <> 0 Or iShapeDispo <> 0) AndAlso (iShapeMaskCount > iShapeDM Or oCustomlayout.Shapes.Count > iShapeDispo) Then
                    ' Limits apply only when iShapeDM or iShapeDispo is non-zero, and then both
                    ' limits are compared. Example: iShapeDM = 5 with iShapeDispo omitted fails as
                    ' soon as the layout holds any shape, because its count exceeds 0. With both
                    ' at 0 the count test is skipped and the result is Ok.
                    Tracehelp.FinTrace("PreTest", "NewShapeInMask", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Tracehelp.FinTrace("PreTest", "NewShapeInMask", "Ok")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, mb)
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "NewShapeInMask")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction NewShapeInMask du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_newshapeinmask_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "NewShapeInMask")
                Throw WindowsApplicationException
            Finally
                oCommon = Nothing
                oCustomlayout = Nothing
            End Try
        End Function

#End Region

#Region "Table"
        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Vérifie si il le tableau est correct
        ''' </summary>
        ''' <returns>ReadyState</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Friend Shared Function isTableOk(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iNumSlide As Integer, _
                                         ByVal iShapeIndex As Integer, ByVal iCountColumn As Integer, ByVal iCountRow As Integer) As ReadyState

            Dim oMessageBox As New MessageBoxContent
            ' bAllOk collects the size test and the column walk below, so that both can run before
            ' a single warning is returned.
            Dim bAllOk As Boolean = True
            Tracehelp.DebutTrace("PreTest", "isTableOk")

            Try
                oMessageBox = New MessageBoxContent
                Try
                    ' Reading .Table works as a probe: a COMException raised here becomes a
                    ' warning instead of an error. Other exception types bypass this inner catch
                    ' and reach the outer handlers.
                    Dim oTable As Microsoft.Office.Interop.PowerPoint.Table = presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table
                Catch ex1 As System.Runtime.InteropServices.COMException
                    oMessageBox.Message = resources.GetStringValue("General_Message_D")
                    oMessageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    oMessageBox.Buttons = MessageBoxButtons.OK
                    oMessageBox.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
                End Try

                'vérifie que le nombre de colonnes et de lignes sont correctes
                If presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Columns.Count <> iCountColumn Or presentation.Slides(iNumSlide).Shapes(iShapeIndex).Table.Rows.Count <> iCountRow Then
                    ' Dimensions must match exactly. For example, iCountColumn = 3 and iCountRow =
                    ' 4 against a table with 3 columns and 5 rows set bAllOk to False because of
                    ' the row count.
                    bAllOk = False
                End If

                ' Columns 1..iCountColumn are fetched one by one. Any exception during that walk,
                ' whatever its type, clears bAllOk instead of escaping to the outer catch.
                Try
                    'vérifie qu'il y a le nombre de colonnes correct
                    For iColumn As Integer = 1 To iCountColumn Step 1
                        Dim oColumn As Microsoft.Office.Interop.PowerPoint.Column = presentation.Slides(iNumSlide).Shapes.Item(iShapeIndex).Table.Columns.Item(iColumn)
                    Next
                Catch ex As Exception
                    bAllOk = False
                End Try

                If bAllOk = False Then
                    oMessageBox.Message = resources.GetStringValue("General_Message_D")
                    oMessageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                    oMessageBox.Buttons = MessageBoxButtons.OK
                    oMessageBox.Icon = MessageBoxIcon.Exclamation

                    Tracehelp.FinTrace("PreTest", "isTableOk", "ShowDialogAndStartAgain")
                    Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBox)
                End If

                Tracehelp.FinTrace("PreTest", "isTableOk", "Ok")
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "isTableOk")
                Throw
            Catch ex As Exception
                Dim wex1 As New WindowsApplicationException("Une erreur est survenue durant la fonction isTableOk du PreTest", ex)
                wex1.ErrorNumber = enuExceptionNumber.PreTest_istableok_error
                Trace.TraceError("Error : " & wex1.ToString())
                Tracehelp.FinTrace("PreTest", "isTableOk")
                Throw wex1
            Finally

            End Try
        End Function

#End Region

#Region "Animation"

        ''' <summary>
        ''' Unlike the other checks, this returns a Boolean and changes the UI. When the selected
        ''' slide has main-sequence animations, it may select the Home ribbon tab and hide the
        ''' "Custom Animation" command bar before returning True. The ByRef outputs give the
        ''' Animations tab element, whether that pane was visible, and whether the Animations tab
        ''' was selected. isTabAnimationSelected is only ever set to True here, so a caller must
        ''' pass it in as False to get a meaningful value.
        ''' </summary>
        Friend Shared Function HasNumberAnimationsVisible(ByVal resources As ResourceManager, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByRef tabAnimation As AutomationElement, ByRef isVisibleAnimationPane As Boolean, ByRef isTabAnimationSelected As Boolean) As Boolean
            Dim oDialogBox As New Tools.DialogBox
            Dim countAnimationVisible As Boolean = False
            Dim tabHome As AutomationElement = Nothing

            Tracehelp.DebutTrace("PreTest", "HasNumberAnimationsVisible")

            Try
                ' Only the first document window in Normal view is examined; in any other view
                ' countAnimationVisible stays False. An empty main sequence returns False at once,
                ' before the pane or ribbon is read, which leaves the ByRef outputs as the caller
                ' passed them.
                If presentation.Windows.Count > 0 AndAlso presentation.Windows(1).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal Then
                    Try
                        If presentation.Windows(1).Selection.SlideRange.TimeLine.MainSequence.Count > 0 Then
                            countAnimationVisible = True
                        Else
                            Return False
                        End If
                    Catch ex As Exception
                        ' Any exception while reading the selection's timeline counts as no
                        ' visible animation, so the method continues to the ribbon checks instead
                        ' of failing.
                        countAnimationVisible = False
                    End Try
                End If

                'Vérification du volet Animation + Animation
                isVisibleAnimationPane = ApplicationManager.Application.CommandBars("Custom Animation").Visible

                'Variables
                Dim hWndHost As IntPtr = IntPtr.Zero
                Dim hWndRibbon As IntPtr = IntPtr.Zero
                Dim hWndCommandBar As IntPtr = IntPtr.Zero
                Dim hWndWorkPane As IntPtr = IntPtr.Zero
                Dim hWndPanel As IntPtr = IntPtr.Zero
                Dim hWndFrame As IntPtr = IntPtr.Zero
                Dim hWndMenu As IntPtr = IntPtr.Zero
                Dim hWndMenuRemove As IntPtr = IntPtr.Zero

                ' The frame window is located by the title "<window caption> - PowerPoint" and
                ' PPTFrameClass. The ribbon's NetUIHWND is then reached through nested child
                ' windows, each matched by the name and class strings shown. Each step runs only
                ' if the previous handle was found, so any miss leaves hWndFrame at IntPtr.Zero.
                hWndHost = oDialogBox.findHwndWindow(presentation.Windows(1).Caption & " - PowerPoint", "PPTFrameClass")

                If hWndHost <> IntPtr.Zero Then
                    hWndRibbon = oDialogBox.findHwndWindowEx(hWndHost, "MsoDockTop", "MsoCommandBarDock")

                    If hWndRibbon <> IntPtr.Zero Then
                        hWndCommandBar = oDialogBox.findHwndWindowEx(hWndRibbon, "Ribbon", "MsoCommandBar")

                        If hWndCommandBar <> IntPtr.Zero Then
                            hWndWorkPane = oDialogBox.findHwndWindowEx(hWndCommandBar, "Ribbon", "MsoWorkPane")

                            If hWndWorkPane <> IntPtr.Zero Then
                                hWndPanel = oDialogBox.findHwndWindowEx(hWndWorkPane, "", "NUIPane")

                                If hWndPanel <> IntPtr.Zero Then
                                    hWndFrame = oDialogBox.findHwndWindowEx(hWndPanel, "", "NetUIHWND")
                                End If
                            End If
                        End If
                    End If
                End If

                'Check if is selected
                Dim rootElement1 As AutomationElement = Nothing
                Dim rootElement2 As AutomationElement = Nothing
                Dim rootElement3 As AutomationElement = Nothing

                ' UI Automation takes over from the native handle. Each level below is searched
                ' only among direct children, and only if the level above was found, so a missing
                ' handle or element leaves tabAnimation and tabHome as Nothing.
                If hWndFrame <> IntPtr.Zero Then
                    rootElement1 = AutomationElement.FromHandle(hWndFrame)
                End If

                If rootElement1 IsNot Nothing Then
                    rootElement2 = PreTest.GetChildElement(rootElement1, ControlType.Pane, "NetUInetpane", "Ribbon")
                End If

                If rootElement2 IsNot Nothing Then
                    rootElement3 = PreTest.GetChildElement(rootElement2, ControlType.Tab, "NetUIPanViewer", Nothing)
                End If

                If rootElement3 IsNot Nothing Then
                    ' Tabs are matched by their displayed names from Var_TabAnimation and
                    ' Var_TabHome, so these resource values must match the ribbon's display
                    ' language.
                    tabAnimation = PreTest.GetChildElement(rootElement3, ControlType.TabItem, "NetUIRibbonTab", resources.GetBaseStringValue("Var_TabAnimation"))
                    tabHome = PreTest.GetChildElement(rootElement3, ControlType.TabItem, "NetUIRibbonTab", resources.GetBaseStringValue("Var_TabHome"))

                    If tabAnimation IsNot Nothing Then
                        ' GetCurrentPattern throws when the tab does not support
                        ' SelectionItemPattern. That exception reaches the outer catch and is
                        ' wrapped as PreTest_hasnumberanimationsvisible_error.
                        If CType(tabAnimation.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Current.IsSelected Then
                            ''c'est que c'est sélectionné
                            isTabAnimationSelected = True
                        End If
                    End If
                End If

                ' Three branches return True, and all of them need animations. If the tab is
                ' selected and the pane visible, it switches to Home and hides the pane. If the
                ' tab is selected and the pane hidden, it switches to Home only. If the pane is
                ' visible but the tab is not selected or Home was not found, it only hides the
                ' pane. Every other case returns False, e.g. animations present, pane hidden and
                ' tab not selected.
                If countAnimationVisible = True And isTabAnimationSelected = True And isVisibleAnimationPane = True And tabHome IsNot Nothing Then
                    ' SelectionItemPattern.Select on the Home tab moves the ribbon away from the
                    ' Animations tab. The pane is then hidden through the same command bar whose
                    ' Visible flag was read earlier.
                    CType(tabHome.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                    ApplicationManager.Application.CommandBars("Custom Animation").Visible = False
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True

                    'Animation/animation visible/pas sélectionné/
                ElseIf countAnimationVisible = True And isTabAnimationSelected = True And isVisibleAnimationPane = False And tabHome IsNot Nothing Then
                    CType(tabHome.GetCurrentPattern(SelectionItemPattern.Pattern), SelectionItemPattern).Select()
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True

                ElseIf countAnimationVisible = True And isVisibleAnimationPane = True Then
                    ApplicationManager.Application.CommandBars("Custom Animation").Visible = False
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "True")
                    Return True

                Else
                    Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible", "False")
                    Return False
                End If

            Catch wEx As WindowsApplicationException
                Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible")
                Throw
            Catch ex As Exception
                Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la fonction HasNumberAnimationsVisible du PreTest", ex)
                WindowsApplicationException.ErrorNumber = enuExceptionNumber.PreTest_hasnumberanimationsvisible_error
                Trace.TraceError("Error : " & WindowsApplicationException.ToString())
                Tracehelp.FinTrace("PreTest", "HasNumberAnimationsVisible")
                Throw WindowsApplicationException
            End Try
        End Function

#Region "Methods used by HasNumberAnimationsVisible"

        ''' <summary>
        ''' Public entry point for the child search; it only forwards its arguments unchanged to
        ''' GetFindFirstElement.
        ''' </summary>
        Public Shared Function GetChildElement(ByVal root As AutomationElement, ByVal ctrlType As System.Windows.Automation.ControlType, ByVal className As String, ByVal name As String) As AutomationElement
            Return GetFindFirstElement(root, ctrlType, className, name)
        End Function

        Private Shared Function GetFindFirstElement(ByVal root As AutomationElement, ByVal ctrlType As ControlType, ByVal className As String, ByVal windowName As String) As AutomationElement

            Try
                ' Only criteria that are not Nothing become PropertyConditions, so passing Nothing
                ' drops that criterion. For example, the tab-viewer lookup passes Nothing for the
                ' name and matches on control type and class name alone.
                Dim oConditions As New List(Of Condition)

                If ctrlType IsNot Nothing Then
                    Dim ctrlCondition As New PropertyCondition(AutomationElement.ControlTypeProperty, ctrlType)
                    oConditions.Add(ctrlCondition)
                End If

                If className IsNot Nothing Then
                    Dim ctrlClassName As New PropertyCondition(AutomationElement.ClassNameProperty, className)
                    oConditions.Add(ctrlClassName)
                End If

                If windowName IsNot Nothing Then
                    Dim ctrlWindowName As New PropertyCondition(AutomationElement.NameProperty, windowName)
                    oConditions.Add(ctrlWindowName)
                End If

                ' The conditions are combined with AND and searched with TreeScope.Children, so
                ' grandchildren are not considered. FindFirst returns the first match in tree
                ' order, or Nothing when there is none.
                Dim isCondition As New AndCondition(oConditions.ToArray)
                Dim ae = root.FindFirst(TreeScope.Children, isCondition)

                Return ae
            Catch
                ' Any exception, whether from building the condition or from FindFirst, is
                ' swallowed and returned as Nothing, so a caller cannot tell an error from an
                ' absent element.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Value type filled by GetGraphInformation and returned by value. GraphType is the local
        ''' name reached three reads into plotArea, DataSeriesCount counts c:ser elements, and
        ''' SsGraphType holds the first attribute of the last c:grouping seen. Fields keep their
        ''' defaults (Nothing, 0) when the chart part or plotArea is missing.
        ''' </summary>
        Private Structure GraphInformation
            Public GraphType As String
            Public DataSeriesCount As Integer
            Public SsGraphType As String
        End Structure

#End Region

#End Region

    End Class

End Namespace
