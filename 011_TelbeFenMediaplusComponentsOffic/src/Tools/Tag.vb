' Stamps an "Identite" tag onto PowerPoint slides, slide shapes, group members, slide-master
' shapes, custom layouts and handout-master shapes, then reads those tags back to detect items
' that were added, removed or moved. Each tag value is a fixed prefix plus the item's 1-based
' position at tagging time. A check method passes only when each item still carries the value its
' current position would have received, so the tagging methods must run before the matching
' checks. CheckTag is the shared exact comparison. Results come back in ShapeState,
' SlideMasterState and SlideState. The tagging, counting and check methods wrap unexpected
' failures in WindowsApplicationException carrying an enuExceptionNumber code, and they trace
' entry and exit through Tracehelp.
Imports TelbeFen.Common.Exceptions

Namespace Tools
    Public Class Tag

#Region "Enum"
        ''' <summary>
        ''' Codes placed in ErrorNumber of the wrapping WindowsApplicationException, so a caller can
        ''' tell which method first failed. The values run consecutively, one per method, with
        ''' CheckTag1 and CheckTag2 separating the slide and shape overloads of CheckTag. An
        ''' exception that is already wrapped passes up unchanged, so the innermost code survives.
        ''' </summary>
        Friend Enum enuExceptionNumber
            Tag_TagShape_Error = 22493318
            Tag_TagTree_Error = 22493319
            Tag_CountTag_Error = 22493320
            Tag_CheckPresentationSlides_Error = 22493321
            Tag_CheckPresentationShape_Error = 22493322
            Tag_FindShape_Error = 22493323
            Tag_TagPresentationSlides_Error = 22493324
            Tag_TagDesignSM_Error = 22493325
            Tag_TagDesignLayoutSM_Error = 22493326
            Tag_TagSlideMasterLayout_Error = 22493327
            Tag_TagHandoutMaster_Error = 22493328
            Tag_CheckDesignSM_Error = 22493329
            Tag_CheckPresentationSlideMasterLayout_Error = 22493330
            Tag_CountTagShape_Error = 22493331
            Tag_CountTaginCustomLayout_Error = 22493332
            Tag_CheckDesignLayoutSM_Error = 22493333
            Tag_CheckTag1_Error = 22493334
            Tag_CheckTag2_Error = 22493335
        End Enum
#End Region

#Region "New structure"
        ''' <summary>
        ''' Result of CheckPresentationShape and FindShape. ShapeIndex is the top-level position
        ''' where the search stopped. ShapeLevel is the group depth of a match found inside a group.
        ''' LessShape means no top-level shape and no group member matched. Only FindShape fills the
        ''' two type counters, and it fills them from the single shape it examines.
        ''' </summary>
        Public Structure ShapeState
            Dim LessShape As Boolean
            Dim ShapeFound As Boolean
            Dim ShapeLevel As Integer
            Dim ShapeIndex As Integer
            Dim ShapeFreeFormCount As Integer
            Dim ShapeHorizontalScrollCount As Integer
        End Structure

        ''' <summary>
        ''' Result of CheckDesignSM and CheckDesignLayoutSM. ValidSlide counts shapes or layouts
        ''' whose tag still equals the value for their current position. SlideMasterOk starts True
        ''' and is cleared by any failed test, and UnorderedShape is set alongside it when items are
        ''' out of order.
        ''' </summary>
        Public Structure SlideMasterState
            Dim UnorderedShape As Boolean
            Dim ValidSlide As Integer
            Dim SlideMasterOk As Boolean
        End Structure

        ''' <summary>
        ''' Result of CheckPresentationSlides. That function returns at the first failed test, so it
        ''' raises at most one of TooSlide, LessSlide and UnorderedSlide, and it clears
        ''' ConfigurationOk whenever it raises one.
        ''' </summary>
        Public Structure SlideState
            Dim TooSlide As Boolean
            Dim LessSlide As Boolean
            Dim UnorderedSlide As Boolean
            Dim ConfigurationOk As Boolean
        End Structure

#End Region

#Region "Tag"
        ''' Tag Presentation
        Public Function TagPresentationSlides(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            ' Writes the bare prefix on the presentation and a numbered tag on each slide. It
            ' returns the slide count, which is the figure CheckPresentationSlides compares
            ' against through startSlidesCount.
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagPresentationSlides")
            Try
                ' The presentation-level tag has no number, so any slide or shape check that needs
                ' an exact numbered value never matches it.
                presentation.Tags.Add("Identite", "JALRALOR")
                For i As Integer = 1 To presentation.Slides.Count
                    ' Slide tags record the 1-based position at tagging time, so the third slide
                    ' gets "JALRALOR3". The order check compares against these positions.
                    presentation.Slides(i).Tags.Add("Identite", "JALRALOR" & i)
                Next

                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides", "Count")
                ' Count is read again after tagging. Tagging does not add or remove slides, so
                ' this equals the number of slides just tagged.
                Return presentation.Slides.Count
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides")
                Throw
            Catch ex As Exception
                Dim WinEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fonction TagPresentationSlides de la classe Tag", ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagPresentationSlides_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides")
                Throw WinEx
            End Try
        End Function

        ''' Tag Shape
        Public Sub TagShape(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal detail As Boolean)
            ' Tags each top-level shape on slide numSlide with its position. When detail is True
            ' it also walks into every group through TagTree, so nested members get path-style
            ' tags. numSlide is 1-based, and a value outside the slide range fails in the Slides
            ' call and is wrapped under Tag_TagShape_Error.
            Dim shapeGroup As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagShape")

            ' The outer Try/Finally clears the group reference whether tagging finishes or throws.
            ' The inner Try does the tracing and wrapping.
            Try
                Try
                    ' A VB For evaluates Shapes.Count once, before the first pass. Tagging does
                    ' not change the count, so the loop covers exactly the shapes present at
                    ' entry.
                    For s As Integer = 1 To presentation.Slides(numSlide).Shapes.Count
                        presentation.Slides(numSlide).Shapes(s).Tags.Add("Identite", "JALRALOR" & s)

                        If detail = True Then
                            If presentation.Slides(numSlide).Shapes(s).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                shapeGroup = presentation.Slides(numSlide).Shapes(s)
                                ' The top-level position becomes the root of the path, and depth
                                ' starts at 1 for direct members of this group.
                                TagTree(shapeGroup, s.ToString, 1)
                            End If
                        End If
                    Next

                Catch oEx As WindowsApplicationException
                    Tracehelp.FinTrace(Me.GetType.ToString, "TagShape")
                    Throw
                Catch ex As Exception
                    Dim WinEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    WinEx.ErrorNumber = enuExceptionNumber.Tag_TagShape_Error
                    Trace.TraceError("Error : " & WinEx.ToString)
                    Tracehelp.FinTrace(Me.GetType.ToString, "TagShape")
                    Throw WinEx
                End Try
            Finally
                'Libération des variables
                shapeGroup = Nothing
            End Try
        End Sub


        ''' <summary>
        ''' Recursively tags every member of a group. Level is the nesting depth, 1 for members of a
        ''' top-level group. ascendant is the comma-separated chain of positions leading to this
        ''' group, so the same member position in different groups yields different values.
        ''' </summary>
        Private Sub TagTree(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal ascendant As String, ByVal Level As Integer)
            ' Holds the path handed down to a nested group. It is rebuilt from ascendant for each
            ' nested group, so sibling groups do not share a suffix.
            Dim currentAscendant As String = ""
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagTree")
            Try
                For s As Integer = 1 To shape.GroupItems.Count

                    ' Group members get a form distinct from top-level tags. Item 2 of top shape 3
                    ' gives "1JALRALOR2:3", and if that item is a group, its item 1 gives
                    ' "2JALRALOR1:3,2". CheckTag compares whole strings, so these never equal a
                    ' plain "JALRALOR" & s.
                    shape.GroupItems(s).Tags.Add("Identite", Level & "JALRALOR" & s & ":" & ascendant)

                    ' Recursion continues only into members that are themselves groups. The depth
                    ' it reaches is bounded only by how deeply the groups nest.
                    If shape.GroupItems(s).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        ' The member's own position is appended, so path "3" becomes "3,2" for
                        ' item 2. That item's children are then tagged at Level + 1.
                        currentAscendant = ascendant & "," & s
                        TagTree(shape.GroupItems(s), currentAscendant, Level + 1)
                    End If
                Next
            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagTree")
                Throw
            Catch ex As Exception
                Dim WinEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagTree_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagTree")
                Throw WinEx
            End Try
        End Sub

        ''' Tag Design-SM
        Public Function TagDesignSM(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal numMaster As Integer = 0) As Integer
            ' Tags every shape on each design's slide master, or only on design numMaster when it
            ' is nonzero, and returns how many shapes it tagged. CheckDesignSM can compare that
            ' number through its shapeCount parameter to spot deleted shapes.
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagDesignSM")

            Dim iCounter As Integer = 0

            Try

                ' Zero means all designs. Any other value is used directly as a 1-based index into
                ' Designs. One outside 1 to Designs.Count fails in that call and is wrapped under
                ' Tag_TagDesignSM_Error.
                If numMaster = 0 Then
                    For i As Integer = 1 To presentation.Designs.Count
                        For s As Integer = 1 To presentation.Designs(i).SlideMaster.Shapes.Count
                            Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM", "TagDesignSM")
                            iCounter += 1
                            ' The tag combines design and shape position, so design 2 shape 5
                            ' gives "JALRALOR2-5" and shapes on different masters stay distinct.
                            presentation.Designs(i).SlideMaster.Shapes(s).Tags.Add("Identite", "JALRALOR" & i & "-" & s)
                        Next
                    Next
                Else
                    ' Single-design branch. Values still embed numMaster, so tags written here
                    ' match what CheckDesignSM expects when it is given the same numMaster, or
                    ' when it checks all designs and this design has the same position.
                    For s As Integer = 1 To presentation.Designs(numMaster).SlideMaster.Shapes.Count
                        Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM", "TagDesignSM")
                        iCounter += 1
                        presentation.Designs(numMaster).SlideMaster.Shapes(s).Tags.Add("Identite", "JALRALOR" & numMaster & "-" & s)
                    Next
                End If

            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM")
                Throw
            Catch ex As Exception
                Dim WinEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignSM de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagDesignSM_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM")
                Throw WinEx
            End Try

            ' Reached only on success, because every catch above rethrows. With no designs or no
            ' shapes it returns 0.
            Return iCounter
        End Function

        ''' Tag Design-SMLayout
        Public Sub TagDesignLayoutSM(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal numMaster As Integer = 0, Optional ByRef numberLayout As Integer = 0)
            ' Tags the first shape of each custom layout with the layout's position. numberLayout
            ' is ByRef and is incremented, never reset, so it returns the caller's starting value
            ' plus the number of layouts tagged. Starting from 0 with two designs of 3 and 4
            ' layouts, it ends at 7.
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagDesignLayoutSM")

            Try
                If numMaster = 0 Then
                    For i As Integer = 1 To presentation.Designs.Count
                        For s As Integer = 1 To presentation.Designs(i).SlideMaster.CustomLayouts.Count
                            ' Only the first shape of each layout carries the tag, and the value
                            ' holds the layout position alone. Layout 2 of design 1 and layout 2
                            ' of design 2 therefore both get "JALRALOR2". A layout with no shapes
                            ' raises an error here, wrapped under Tag_TagDesignLayoutSM_Error.
                            presentation.Designs(i).SlideMaster.CustomLayouts(s).Shapes(1).Tags.Add("Identite", "JALRALOR" & s)
                            ' One increment per layout. This total is the figure
                            ' CheckDesignLayoutSM later receives as initialNumberLayout for a
                            ' single design.
                            numberLayout += 1
                        Next
                    Next
                Else
                    ' Single-design branch. The loop variable here is the layout position, so the
                    ' values match the all-designs branch for the same design.
                    For i As Integer = 1 To presentation.Designs(numMaster).SlideMaster.CustomLayouts.Count
                        presentation.Designs(numMaster).SlideMaster.CustomLayouts(i).Shapes(1).Tags.Add("Identite", "JALRALOR" & i)
                        numberLayout += 1
                    Next
                End If

            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignLayoutSM")
                Throw
            Catch ex As Exception
                Dim WinEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagDesignLayoutSM_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignLayoutSM")
                Throw WinEx
            End Try
        End Sub

        ''' Tag Slide-Master/Layout(s)
        Public Function TagSlideMasterLayout(ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout) As Integer
            ' Tags every shape of one custom layout with its position and returns the count, which
            ' always equals Shapes.Count. That count is the figure
            ' CheckPresentationSlideMasterLayout compares against through indexShapeLayout. Shape
            ' 1 receives "JALRALOR1", the same value TagDesignLayoutSM writes there.
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagSlideMasterLayout")

            Dim iCountTag As Integer = 0

            Try
                For i As Integer = 1 To customLayout.Shapes.Count
                    customLayout.Shapes(i).Tags.Add("Identite", "JALRALOR" & i)
                    iCountTag += 1
                Next

                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout", "iCountTag")
                Return iCountTag
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout")
                Throw
            Catch ex As Exception
                Dim WinEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagSlideMasterLayout_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout")
                Throw WinEx
            End Try
        End Function

        ''' Tag Handout-Master
        Public Sub TagHandoutMaster(ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation)
            ' Tags the handout master's shapes by position with the same plain numbered form used
            ' for slide shapes. Nothing is returned, so a caller that needs the count must read
            ' HandoutMaster.Shapes.Count itself.
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagHandoutMaster")
            Try
                For s As Integer = 1 To presentation.HandoutMaster.Shapes.Count
                    presentation.HandoutMaster.Shapes(s).Tags.Add("Identite", "JALRALOR" & s)
                Next

            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagHandoutMaster")
                Throw
            Catch ex As Exception
                Dim WinEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagHandoutMaster de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_TagHandoutMaster_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagHandoutMaster")
                Throw WinEx
            End Try
        End Sub

#End Region

#Region "Count Tags"
        ''' Count tag of slides into a presentation
        Public Function CountTag(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Integer
            ' Counts slides whose tag begins with the prefix, whatever number follows it. It does
            ' not check order, so "JALRALOR12" counts the same as "JALRALOR1".
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTag")
            Try
                ' An Integer local starts at 0 in VB, so a presentation with no tagged slides
                ' returns 0.
                Dim iCount As Integer
                For i As Integer = 1 To presentation.Slides.Count
                    Try
                        ' A tag value shorter than eight characters, such as an empty one, makes
                        ' Substring throw ArgumentOutOfRangeException. That is swallowed below, so
                        ' the slide is simply not counted.
                        If presentation.Slides(i).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                            iCount += 1
                        End If
                    Catch ex As ArgumentOutOfRangeException
                    End Try
                Next

                Trace.TraceInformation("Retour" & iCount)

                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag", "iCount")
                Return iCount
            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag")
                Throw
            Catch ex As Exception
                Dim WinEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CountTag du point : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_CountTag_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag")
                Throw WinEx
            End Try
        End Function

#End Region

#Region "Check Functions"
        ''' Check slides into the presentation
        Public Function CheckPresentationSlides(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal startSlidesCount As Integer) As SlideState
            ' Compares the current slides with the startSlidesCount recorded at tagging time. It
            ' first looks at the raw slide count, then at how many slides still carry a tag, and
            ' finally at whether each slide sits at its tagged position. Example: five slides are
            ' tagged, then slide 2 is deleted and a new untagged slide is added. The count of 5
            ' passes, but only four tagged slides remain, leaving startSlideCount at 1, so
            ' LessSlide is reported.
            Dim initialSlideCount As Integer = 0
            ' Starts at the expected total and drops by one per tagged slide found. A positive
            ' remainder means tagged slides are missing.
            Dim startSlideCount As Integer = 0
            Dim oSlideState As New SlideState

            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationSlides")
            Try

                ' Assumes success, and each failed test below clears the flag before returning.
                oSlideState.ConfigurationOk = True

                'Vérifie si la présentation en cours contient moins ou plus de diapositives que la configuration initiale
                initialSlideCount = presentation.Slides.Count
                ' More slides than were tagged is reported at once, before any tag is read,
                ' whether or not the extra slides carry tags.
                If initialSlideCount > startSlidesCount Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo ajoutée")
                    CheckPresentationSlides = oSlideState
                    Exit Function
                End If

                Try
                    'Count shape tag
                    startSlideCount = startSlidesCount
                    ' The bound is the current count, already known to be no larger than
                    ' startSlidesCount at this point.
                    For v As Integer = 1 To initialSlideCount
                        Try
                            If presentation.Slides(v).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                                startSlideCount -= 1
                            End If
                        Catch ex As ArgumentOutOfRangeException
                        End Try
                    Next
                Catch ex As ArgumentOutOfRangeException
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "présence diapo non taguée")
                    Return oSlideState
                End Try


                ' Example: 5 expected, 4 tagged slides found, remainder 1, so a tagged slide was
                ' removed, even if an untagged one took its place.
                If startSlideCount > 0 Then
                    oSlideState.LessSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo supprimée")
                    CheckPresentationSlides = oSlideState
                    Exit Function
                End If

                If startSlideCount < 0 Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "oSlideState")
                    CheckPresentationSlides = oSlideState
                    Exit Function
                End If


                'Vérifie si les diapositives de la présentation en cours sont rangées dans le même ordre que celles de la configuration initiale.
                For i = 1 To initialSlideCount
                    Try
                        ' The order check runs only once the counts balance. Slide i must carry
                        ' exactly "JALRALOR" & i, as written by TagPresentationSlides, and the
                        ' first mismatch returns.
                        If Not CheckTag(presentation.Slides(i), "JALRALOR" & i) Then
                            oSlideState.UnorderedSlide = True
                            oSlideState.ConfigurationOk = False
                            Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo désordonnées")
                            CheckPresentationSlides = oSlideState
                            Exit Function
                        End If
                    Catch ex As ArgumentOutOfRangeException
                    End Try
                Next

                ' Only reached when the count and order tests all passed, so ConfigurationOk is
                ' still True.
                CheckPresentationSlides = oSlideState

            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
                Throw
            Catch ex As Exception
                Dim WinEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlides_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
                Throw WinEx
            End Try

            ' Runs after the successful path falls out of the Try. The early exits above trace
            ' their own reason before leaving.
            Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
        End Function

        ''' Check slide shapes
        Public Function CheckPresentationShape(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal frameName As String, ByVal group As Boolean) As ShapeState
            ' Searches slide numSlide for the top-level shape whose tag equals frameName. When
            ' group is True it also searches inside each group shape through FindShape. On a
            ' top-level match, ShapeFound and ShapeIndex report the position. On a group match,
            ' ShapeIndex is the group's position and ShapeLevel comes from FindShape. With no
            ' match at all, LessShape is set.
            Dim grp As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim r As New ShapeState
            Dim getStateGroup As New ShapeState
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationShape")

            Try
                Dim shapeCount As Integer
                ' i is declared outside the loop so its final value can be read afterwards. A VB
                ' For that runs to the end leaves i at shapeCount + 1.
                Dim i As Integer
                Try
                    shapeCount = presentation.Slides(numSlide).Shapes.Count

                    'Vérifie si les formes de la diapository en cours de vérification sont rangées dans le mêm ordre que celles de la diapo de la presentation originale
                    For i = 1 To shapeCount
                        ' The first exact match stops the search, leaving i at that position. With
                        ' duplicate values, only the earlier shape is reported.
                        If CheckTag(presentation.Slides(numSlide).Shapes(i), frameName) Then
                            Exit For
                        Else
                            If group Then
                                If presentation.Slides(numSlide).Shapes(i).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                    grp = presentation.Slides(numSlide).Shapes(i)
                                    ' Each group member is searched from level 1. The first member
                                    ' whose subtree holds the tag ends this inner loop.
                                    For j = 1 To grp.GroupItems.Count
                                        getStateGroup = FindShape(grp.GroupItems(j), frameName, 1)
                                        If getStateGroup.ShapeFound Then
                                            r.ShapeFound = True
                                            r.ShapeLevel = getStateGroup.ShapeLevel
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' A match inside this group ends the outer loop too, so i stays on
                                ' the group's position.
                                If getStateGroup.ShapeFound Then
                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    ' Example: with 4 shapes and no match, i ends at 5 and 4 < 5 gives LessShape.
                    ' A match at position 2 leaves i at 2, which is recorded as ShapeIndex. An
                    ' empty slide leaves i at 1 and also gives LessShape.
                    If shapeCount < i Then
                        r.LessShape = True
                        r.ShapeLevel = 0
                    Else
                        r.ShapeFound = True
                        r.ShapeIndex = i
                    End If

                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape", "oReturn")
                    CheckPresentationShape = r

                Catch oEx As WindowsApplicationException
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape")
                    Throw
                Catch ex As Exception
                    Dim WinEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                    WinEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationShape_Error
                    Trace.TraceError("Error : " & WinEx.ToString)
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape")
                    Throw WinEx
                End Try
            Finally
                ' Runs on both success and failure and drops the reference to the last group
                ' examined.
                grp = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Checks the slide-master shapes of every design, or of design numMaster only. It counts
        ''' shapes whose tag contains the prefix (iCountTag) and shapes whose tag equals the
        ''' design-and-position value (ValidSlide). shapeCount is the expected number of tagged
        ''' shapes, such as the return value of TagDesignSM. Example: 6 shapes are tagged and one is
        ''' deleted; iCountTag becomes 5, which is below 6, so SlideMasterOk is False.
        ''' </summary>
        Public Function CheckDesignSM(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal shapeCount As Integer, Optional ByVal numMaster As Integer = 0) As SlideMasterState
            Dim iCountTag As Integer = 0
            Dim oReturn As New SlideMasterState
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckDesignSM")

            Try
                oReturn.SlideMasterOk = True
                If numMaster = 0 Then
                    'Vérifie si les formes de la présentation en cours de vérification sont rangées dans le même ordre que celles de la présentation originale.
                    For i As Integer = 1 To presentation.Designs.Count
                        For s As Integer = 1 To presentation.Designs(i).SlideMaster.Shapes.Count
                            Try
                                ' IndexOf accepts the prefix anywhere in the value, so this counts
                                ' any tagged shape whatever its number. The exact position test is
                                ' the CheckTag call below.
                                If presentation.Designs(i).SlideMaster.Shapes(s).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iCountTag += 1
                                End If
                            Catch ex As ArgumentOutOfRangeException

                            End Try

                            ' Matching needs both the design number and the current position to be
                            ' unchanged. A shape moved to another position no longer counts as
                            ' valid.
                            If CheckTag(presentation.Designs(i).SlideMaster.Shapes(s), "JALRALOR" & i & "-" & s) Then
                                oReturn.ValidSlide += 1
                            End If
                        Next
                    Next
                Else
                    'Vérifie si les formes de la présentation en cours de vérification sont rangées dans le même ordre que celles de la présentation originale.
                    For s As Integer = 1 To presentation.Designs(numMaster).SlideMaster.Shapes.Count
                        Try
                            If presentation.Designs(numMaster).SlideMaster.Shapes(s).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                iCountTag += 1
                            End If
                        Catch ex As ArgumentOutOfRangeException

                        End Try

                        ' In this branch the design number in the expected value is numMaster
                        ' itself, matching the single-design branch of TagDesignSM.
                        If CheckTag(presentation.Designs(numMaster).SlideMaster.Shapes(s), "JALRALOR" & numMaster & "-" & s) Then
                            oReturn.ValidSlide += 1
                        End If
                    Next
                End If

                'Si il y a moins de shapes tagué que de shape existant dans le SM en cours de vérification alors 
                If oReturn.ValidSlide < iCountTag Then
                    ' ValidSlide counts shapes still at their tagged position; iCountTag counts
                    ' every tagged shape. Deleting the second of four shapes leaves JALRALOR1-1,
                    ' JALRALOR1-3 and JALRALOR1-4 at positions 1 to 3. iCountTag is then 3 and
                    ' ValidSlide is 1, so the order is flagged.
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")

                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If

                ' A deleted tagged shape lowers iCountTag. A newly added untagged shape raises
                ' neither count, so additions alone never fail this test.
                If iCountTag < shapeCount Then
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                    oReturn.SlideMasterOk = False
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM", "oReturn")
                Return oReturn
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckDesignSM de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CheckDesignSM_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM")
                Throw winEx
            End Try
        End Function

        ''' Check Design layout
        Public Function CheckDesignLayoutSM(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByRef presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal numMaster As Integer = 0, Optional ByVal initialNumberLayout As Integer = 0) As SlideMasterState
            ' Checks custom layouts through the tag on each layout's first shape.
            ' initialCountCustomLayout starts at the layout count and loses one for each layout
            ' whose MatchingName equals the resource string "Var_UntagedLayout". Those layouts are
            ' not expected to carry a tag. Fewer tagged layouts than that adjusted count clears
            ' SlideMasterOk, and so does a position mismatch, which also sets UnorderedShape.
            Dim iCountTag As Integer = 0
            Dim initialCountCustomLayout As Integer = 0
            Dim oReturn As New SlideMasterState
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckDesignLayoutSM")

            Try
                oReturn.SlideMasterOk = True
                If numMaster = 0 Then
                    'Vérifie si les formes de la présentation en cours de vérification sont rangées dans le même ordre que celles de la présentation originale.
                    For i As Integer = 1 To presentation.Designs.Count
                        initialCountCustomLayout = presentation.Designs(i).SlideMaster.CustomLayouts.Count
                        ' Counters restart for each design, so each design's order is checked at
                        ' the end of its turn; after the loop the check below sees the last one again.
                        iCountTag = 0
                        oReturn.ValidSlide = 0
                        For s As Integer = 1 To presentation.Designs(i).SlideMaster.CustomLayouts.Count
                            Try
                                ' The resource string is fetched again for each layout. In this
                                ' branch the exclusion applies on every design, whatever the
                                ' template name.
                                If presentation.Designs(i).SlideMaster.CustomLayouts(s).MatchingName = resources.GetStringValue("Var_UntagedLayout") Then
                                    initialCountCustomLayout = initialCountCustomLayout - 1
                                End If

                                ' As in CheckDesignSM, the prefix may appear anywhere in the
                                ' value. Only the first shape is read, because TagDesignLayoutSM
                                ' tags nothing else on a layout.
                                If presentation.Designs(i).SlideMaster.CustomLayouts(s).Shapes(1).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iCountTag += 1
                                End If
                            Catch ex As ArgumentOutOfRangeException
                            End Try

                            ' The expected value holds the layout position alone, matching
                            ' TagDesignLayoutSM. A layout that moved, or one added in the middle,
                            ' shifts every later layout out of place.
                            If CheckTag(presentation.Designs(i).SlideMaster.CustomLayouts(s).Shapes(1), "JALRALOR" & s) Then
                                oReturn.ValidSlide += 1
                            End If
                        Next
                        ' Example: 5 layouts, one of them named as the untagged layout, gives an
                        ' expected count of 4. If only 3 first-shape tags remain, 3 < 4 and the
                        ' master fails.
                        If iCountTag < initialCountCustomLayout Then
                            Trace.TraceInformation("Retour SlideMasterOk : False")
                            oReturn.SlideMasterOk = False
                        End If
                        ' Order is checked for each design inside the loop, so an earlier design's
                        ' failure is recorded even though ValidSlide and iCountTag are reset for
                        ' the next design.
                        If oReturn.ValidSlide < iCountTag Then oReturn.UnorderedShape = True : oReturn.SlideMasterOk = False
                    Next
                Else
                    initialCountCustomLayout = presentation.Designs(numMaster).SlideMaster.CustomLayouts.Count
                    iCountTag = 0
                    oReturn.ValidSlide = 0
                    'Vérifie si les formes de la présentation en cours de vérification sont rangées dans le même ordre que celles de la présentation originale.
                    For s As Integer = 1 To presentation.Designs(numMaster).SlideMaster.CustomLayouts.Count
                        Try
                            ' In the single-design branch, untagged layouts are excluded only when
                            ' the template name also matches the resource "Var_SlideMasterFinal".
                            ' The comparison ignores case through ToLower on both sides.
                            If presentation.TemplateName.ToLower = resources.GetStringValue("Var_SlideMasterFinal").ToLower AndAlso presentation.Designs(numMaster).SlideMaster.CustomLayouts(s).MatchingName = resources.GetStringValue("Var_UntagedLayout") Then
                                initialCountCustomLayout = initialCountCustomLayout - 1
                            End If
                            If presentation.Designs(numMaster).SlideMaster.CustomLayouts(s).Shapes(1).Tags("Identite").IndexOf("JALRALOR") <> -1 Then
                                iCountTag += 1
                            End If

                        Catch ex As ArgumentOutOfRangeException

                        End Try

                        If CheckTag(presentation.Designs(numMaster).SlideMaster.CustomLayouts(s).Shapes(1), "JALRALOR" & s) Then
                            oReturn.ValidSlide += 1
                        End If
                    Next

                    If iCountTag < initialCountCustomLayout Then
                        Trace.TraceInformation("Retour SlideMasterOk : False")
                        oReturn.SlideMasterOk = False
                    End If

                    ' Compares the layout total from TagDesignLayoutSM with the adjusted current
                    ' count. Example: 5 layouts tagged, then one ordinary layout added, gives 6 ≠
                    ' 5, which fails; a layout added with the excluded name gives 6 − 1 = 5, which
                    ' passes. With the default of 0, any design that still has an adjusted count
                    ' above zero fails this test.
                    If initialNumberLayout <> initialCountCustomLayout Then
                        Trace.TraceInformation("Retour SlideMasterOk : False")
                        oReturn.SlideMasterOk = False
                    End If
                End If

                'Si il y a moins de shapes tagué que de shape existant dans le SM en cours de vérification alors 
                If oReturn.ValidSlide < iCountTag Then
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")
                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If

                Trace.TraceInformation("Retour SlideMasterOk : True")

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM", "oReturn")
                Return oReturn
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CheckDesignLayoutSM_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM")
                Throw winEx
            End Try
        End Function

        ''' Check slide master layout
        Public Function CheckPresentationSlideMasterLayout(ByVal customLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, ByVal indexShapeLayout As Integer) As Boolean
            ' Counts the shapes of one custom layout whose tag equals the value for their current
            ' position, and returns False when fewer than indexShapeLayout match. indexShapeLayout
            ' is the count returned by TagSlideMasterLayout. A value of 0 or below always yields
            ' True.
            Dim iCountTag As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")

            Try
                'Vérifie si les formes de la présentation en cours de vérification sont rangées dans le même ordre que celles de la présentation originale.
                For i = 1 To customLayout.Shapes.Count
                    ' Five shapes tagged in order, with the last then moved to the front, give
                    ' JALRALOR5 followed by JALRALOR1 to JALRALOR4 at positions 1 to 5. None
                    ' match, 0 < 5, and False is returned. An untagged shape added at the end
                    ' leaves the count at 5.
                    If CheckTag(customLayout.Shapes(i), "JALRALOR" & i) Then
                        iCountTag += 1
                    End If
                Next

                'Si iCountTag a une valeur inférieure à indexShapeLayout alors le slideMasterLayout a été modifié par l'utilisateur
                If iCountTag < indexShapeLayout Then
                    ' A deleted shape, a reordered shape, or a layout whose tags were never
                    ' written all fail here. Extra untagged shapes do not.
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout", "False")
                    Return False
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout", "True")
                Return True
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckPresentationSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CheckPresentationSlideMasterLayout_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")
                Throw winEx
            End Try

        End Function


        ''' <summary>
        ''' Exact, whole-string comparison of a slide's tag with the expected value. An
        ''' ArgumentOutOfRangeException raised while reading the tag counts as no match rather than
        ''' an error, and other failures are wrapped under Tag_CheckTag1_Error.
        ''' </summary>
        Public Function CheckTag(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide, ByVal tagSlide As String) As Boolean
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckTag")

            Try
                If slide.Tags("Identite") = tagSlide Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "True")
                    Return True
                Else
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                    Return False
                End If

            Catch ex As ArgumentOutOfRangeException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException
                winEx = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CheckTag1_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw winEx
            End Try
        End Function

        ''' <summary>
        ''' Shape overload used by every shape and layout check above and by FindShape. Its failures
        ''' are wrapped under Tag_CheckTag2_Error, so a caller can tell them apart from slide
        ''' failures.
        ''' </summary>
        Public Function CheckTag(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal tagShape As String) As Boolean
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckTag")
            Try
                ' The same rule as the slide overload applies, so group-member tags like
                ' "1JALRALOR2:3" never match a top-level name.
                If shape.Tags("Identite") = tagShape Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "True")
                    Return True
                Else
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                    Return False
                End If
            Catch ex As ArgumentOutOfRangeException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw
            Catch ex As Exception
                Dim WinEx As WindowsApplicationException
                WinEx = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                WinEx.ErrorNumber = enuExceptionNumber.Tag_CheckTag2_Error
                Trace.TraceError("Error : " & WinEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw WinEx
            End Try
        End Function

        ''' <summary>
        ''' Returns the first slide, in position order, whose tag equals tagName, or Nothing when
        ''' none does. It adds no tracing or wrapping of its own, so a wrapped exception from
        ''' CheckTag reaches the caller directly.
        ''' </summary>
        Public Function getSlideByTagName(ByVal slides As Microsoft.Office.Interop.PowerPoint.Slides, ByVal tagName As String) As Microsoft.Office.Interop.PowerPoint.Slide
            For s As Integer = 1 To slides.Count
                If CheckTag(slides(s), tagName) Then
                    Return slides(s)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Same search over a Shapes collection. It visits only top-level shapes, so members of a
        ''' group, which carry path-style tags, are never returned.
        ''' </summary>
        Public Function getShapeByTagName(ByVal shapes As Microsoft.Office.Interop.PowerPoint.Shapes, ByVal tagName As String) As Microsoft.Office.Interop.PowerPoint.Shape
            For s As Integer = 1 To shapes.Count
                If CheckTag(shapes(s), tagName) Then
                    Return shapes(s)
                End If
            Next
            Return Nothing
        End Function

#End Region

#Region "Find Shape"
        'Cette fonction permet de vérifier si la forme en cours de balayage contient un drawingObject
        Private Function FindShape(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal name As String, ByVal indexLevel As Integer) As ShapeState
            ' Recursive search of a shape and its group members for the tag name. indexLevel is
            ' the depth of the shape being examined. On a direct match, ShapeFound is set and
            ' ShapeLevel equals indexLevel. Two special names, "msoFreeform" and
            ' "msoShapeHorizontalScroll", are also tried as a tag first; when that fails, the
            ' shape's type is tested and counted in this call's result.
            Dim ret As New ShapeState
            Tracehelp.DebutTrace(Me.GetType.ToString, "FindShape")

            Try
                If CheckTag(shape, name) Then
                    ret.ShapeFound = True
                    Trace.TraceInformation("Retour ShapeFound : True")
                    ret.ShapeLevel = indexLevel
                    Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                    Return ret
                ElseIf name = "msoFreeform" Then
                    If shape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform Then
                        ret.ShapeFreeFormCount += 1
                    End If
                ElseIf name = "msoShapeHorizontalScroll" Then
                    If shape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape And shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeHorizontalScroll Then
                        ret.ShapeHorizontalScrollCount += 1
                    End If
                End If

                'Analyse si la forme est un groupe
                If shape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                    Dim tmp As ShapeState
                    For v As Integer = 1 To shape.GroupItems.Count
                        tmp = FindShape(shape.GroupItems(v), name, indexLevel + 1)
                        ' The found flag is replaced on each pass. It therefore reflects only the
                        ' last member examined, until a match breaks the loop.
                        ret.ShapeFound = tmp.ShapeFound
                        If ret.ShapeFound Then
                            ' Set to the child's depth, indexLevel + 1, whatever depth the child's
                            ' own search reached. Starting at level 1, a match in a nested group's
                            ' member is reported as level 2.
                            ret.ShapeLevel = indexLevel + 1
                            Exit For
                        End If
                    Next
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                Return ret

            Catch ex As ArgumentOutOfRangeException
                ret.ShapeFound = False
                Trace.TraceInformation("Retour ShapeFound : False")
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                Return ret
            Catch oEx As TelbeFen.Common.Exceptions.WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape")
                Throw
            Catch ex As Exception
                Dim winEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_FindShape_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape")
                Throw winEx
            End Try
        End Function


#Region "Count Shape with Tag"
        'Cette fonction permet de comptabiliser le nombre de forme tagués "JALRALOR" dans la forme en cours de balayage
        Public Function CountTagShape(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal numSlide As Integer, ByVal name As String, Optional ByRef shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer
            ' Counts top-level shapes on slide numSlide whose tag exactly equals name. The
            ' optional ByRef shape receives the last matching shape in position order. Example: if
            ' positions 2 and 5 both carry the value, it returns 2 and shape refers to the shape
            ' at 5. With no match, shape keeps whatever the caller passed in.
            Dim iCount As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTagShape")
            Try
                For v As Integer = 1 To presentation.Slides(numSlide).Shapes.Count
                    If CheckTag(presentation.Slides(numSlide).Shapes(v), name) Then
                        iCount += 1
                        shape = presentation.Slides(numSlide).Shapes(v)
                    End If
                Next

                Trace.TraceInformation("Retour " & iCount)

                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape", "iCount")
                Return iCount

            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTagShape de la class " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CountTagShape_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape")
                Throw winEx
            End Try
        End Function
#End Region

#Region "Count Custom Layout Master with Tag"
        'Cette fonction permet de comptabiliser le nombre de forme tagués "JALRALOR" dans la forme en cours de balayage
        Public Function CountTaginCustomLayout(ByVal master As Microsoft.Office.Interop.PowerPoint.Design, Optional ByRef isNewCustomLayout As Boolean = False) As Integer
            ' Counts the layouts of one design whose first-shape tag starts with the prefix.
            ' isNewCustomLayout is only ever set to True, never back to False, so the caller's
            ' starting value carries through. Example: 4 layouts, one of them added after tagging
            ' with an empty first-shape tag, gives 3 with the flag set.
            Dim iCount As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTaginCustomLayout")
            Try
                For v As Integer = 1 To master.SlideMaster.CustomLayouts.Count
                    Try
                        ' Substring throws ArgumentOutOfRangeException for any value shorter than
                        ' eight characters, an empty tag included. That is what marks a layout as
                        ' new here.
                        If master.SlideMaster.CustomLayouts(v).Shapes(1).Tags("Identite").Substring(0, 8) = "JALRALOR" Then
                            iCount += 1
                        End If
                    Catch ex As ArgumentOutOfRangeException
                        isNewCustomLayout = True
                    End Try

                Next

                Trace.TraceInformation("Retour " & iCount)

                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout", "iCount")
                Return iCount

            Catch oEx As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout")
                Throw
            Catch ex As Exception
                Dim winEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTaginCustomLayout de la class " & Me.GetType.ToString, ex)
                winEx.ErrorNumber = enuExceptionNumber.Tag_CountTaginCustomLayout_Error
                Trace.TraceError("Error : " & winEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout")
                Throw winEx
            End Try
        End Function
#End Region


#End Region

    End Class
End Namespace
