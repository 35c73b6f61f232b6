' Helper routines for a PowerPoint add-in that works through the Office interop object model. They
' locate a presentation's slide show window, count and locate words in both PowerPoint TextRange
' and Office TextRange2 objects, find a custom layout by name, and list chart, table and SmartArt
' shapes per slide. They also count paragraphs, join URL segments and trigger an accessibility
' item in the application window. The class keeps no state: its methods read the COM objects they
' are given or reach the running application through My.Component.ApplicationManager. Most methods
' share one pattern: open a trace with Tracehelp.DebutTrace, close it with FinTrace on every exit,
' pass WindowsApplicationException through unchanged, and wrap any other exception with an
' enuExceptionNumber code.
Imports Microsoft.Office.Core
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Namespace Tools
    ''' <summary>
    ''' Has no fields, so its methods can be called on any instance and in any order; the nested
    ''' GraphResult structure and enuExceptionNumber enum serve the shape scans and the error
    ''' handlers.
    ''' </summary>
    Public Class Common

        ''' <summary>
        ''' Recherche la fenêtre de diaporama correspondant à la présentation
        ''' </summary>
        ''' <param name="presentation">Présentation concernée</param>
        ''' <returns>Fenêtre de diaporama, sinon Nothing</returns>
        Public Function getSlideShowWindowPresentation(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
            ' Any exception raised while walking the windows or reading
            ' presentation.SlideShowWindow is swallowed and becomes Nothing, so a caller cannot
            ' tell a failure from a presentation that is not being shown.
            Try
                ' Scans every running slide show window of the application and returns the first
                ' one that Equals the presentation's own SlideShowWindow; that property is read
                ' again on each pass.
                For Each oWindow As Microsoft.Office.Interop.PowerPoint.SlideShowWindow In My.Component.ApplicationManager.Application.SlideShowWindows
                    If oWindow.Equals(presentation.SlideShowWindow) Then
                        Return oWindow
                    End If
                Next
                ' Reached when no running window matched, including when the application has no
                ' slide show windows at all.
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Fonction permettant de compte les occurences d'un mot
        ''' </summary>
        ''' <param name="textRange">Objet représentant l'écriture</param>
        ''' <param name="textToFind">Text a trouver</param>
        ''' <param name="twoWords">Boolean indiquant si l'écriture est remplacée sur un ou deux mots</param>
        ''' <returns>integer : nombre de mots trouvés</returns>
        Public Function FindText(ByVal textRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal textToFind As String, Optional ByVal twoWords As Boolean = False) As Integer
            Dim countMatch As Integer = 0
            ' Every exit path below calls Tracehelp.FinTrace after this DebutTrace, so any return
            ' or throw added here should also close the trace.
            Tracehelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try

                ' Two-word mode joins each word with the next one, and each word keeps its own
                ' trailing space: "Mont " and "Blanc " give "Mont Blanc ", which trims to "Mont
                ' Blanc". Pairs overlap, so the words "a a a" searched for "a a" count 2.
                If twoWords Then
                    ' Stops at Count - 1 so that iIndex + 1 stays inside the word collection; with
                    ' zero or one word the loop does not run and the result is 0.
                    For iIndex As Integer = 1 To textRange.Words.Count - 1
                        ' Only the joined pair is trimmed, and the comparison is case-sensitive,
                        ' unlike the TextRange2 overload.
                        If (textRange.Words(iIndex).Text + textRange.Words(iIndex + 1).Text).Trim = textToFind Then
                            countMatch += 1
                        End If
                    Next
                Else
                    For iIndex As Integer = 1 To textRange.Words.Count
                        ' Trimming removes the space that trails each word, so the word "chat "
                        ' matches "chat"; case must match exactly.
                        If textRange.Words(iIndex).Text.Trim = textToFind Then
                            countMatch += 1
                        End If
                    Next
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "FindText", "Retour : " & countMatch)
                Return countMatch

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                ' Any other failure, such as a COM error from the text range, is wrapped with the
                ' Common_findtext_1_error code, logged through Trace.TraceError and thrown
                ' instead, with the original kept as inner exception.
                Dim FindText_1_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                FindText_1_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " & Me.GetType.ToString, ex)
                FindText_1_Error.ErrorNumber = enuExceptionNumber.Common_findtext_1_error
                Trace.TraceError("Error : " & FindText_1_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw FindText_1_Error
            End Try
        End Function

        ''' <summary>
        ''' Fonction permettant de compte les occurences d'un mot
        ''' </summary>
        ''' <param name="textRange">Objet représentant l'écriture</param>
        ''' <param name="textToFind">Text a trouver</param>
        ''' <param name="hasTwoWords">Boolean indiquant si l'écriture est remplacée sur un ou deux mots</param>
        ''' <returns>integer : nombre de mots trouvés</returns>
        Public Function FindText(ByVal textRange As TextRange2, ByVal textToFind As String, Optional ByVal hasTwoWords As Boolean = False) As Integer
            Dim countMatch As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try

                ' Same pairing as the TextRange overload, but both sides are lower-cased, so "Mont
                ' Blanc" matches "mont blanc".
                If hasTwoWords Then
                    ' Words(True) passes True as the start argument, which VB converts to -1; its
                    ' Count bounds the loop while each word is read with Words(iIndex).
                    For iIndex As Integer = 1 To textRange.Words(True).Count - 1
                        If (textRange.Words(iIndex).Text + textRange.Words(iIndex + 1).Text).Trim.ToLower = textToFind.ToLower Then
                            countMatch += 1
                        End If
                    Next
                Else
                    ' Counts single words regardless of case and surrounding spaces: a range
                    ' holding "Le" and "le" counts 2 for "le".
                    For iIndex As Integer = 1 To textRange.Words(True).Count
                        If textRange.Words(iIndex).Text.Trim.ToLower = textToFind.ToLower Then
                            countMatch += 1
                        End If
                    Next
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "FindText", "Retour :" & countMatch)
                Return countMatch

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                ' Same wrapping as the TextRange overload, tagged with Common_findtext_2_error.
                Dim FindText_2_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                FindText_2_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType.ToString, ex)
                FindText_2_Error.ErrorNumber = enuExceptionNumber.Common_findtext_2_error
                Trace.TraceError("Error : " & FindText_2_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw FindText_2_Error
            End Try
        End Function

        ''' <summary>
        ''' Fonction permettant de compte les occurences d'un mot sur plusieurs mots
        ''' </summary>
        ''' <param name="textRange">Objet représentant l'écriture</param>
        ''' <param name="textToFind">Text a trouver</param>
        ''' <param name="countTextRangeWord">Nombre de mots composant le texte à trouver</param>
        ''' <returns>integer : nombre de mots trouvés</returns>
        Public Function FindMoreWords(ByVal textRange As TextRange2, ByVal textToFind As String, ByVal countTextRangeWord As Integer) As Integer
            Dim sWord As String
            Dim nIndex As Integer = 0
            Dim countMatch As Integer = 0
            ' The trace is opened and closed under the name FindText, so log entries for this
            ' method appear under that name.
            Tracehelp.DebutTrace(Me.GetType.ToString, "FindText")
            Try

                ' Windows start at each word except the last, so with countTextRangeWord set to 1
                ' the final word is never compared.
                For iIndex As Integer = 1 To textRange.Words(True).Count - 1

                    ' Reset for each start index so every window is built from scratch.
                    sWord = ""
                    ' Builds a window of countTextRangeWord consecutive words starting at iIndex.
                    ' With a count of 3 and iIndex 2, words 2, 3 and 4 are joined, each with its
                    ' own spacing. Indexes past the word count are not appended, so windows
                    ' near the end are shorter.
                    For nIndex = iIndex To iIndex + countTextRangeWord - 1
                        If nIndex <= textRange.Words(True).Count Then
                            sWord += textRange.Words(nIndex).Text
                        End If
                    Next
                    ' The whole window is trimmed and lower-cased before the comparison, but
                    ' spacing between the joined words must match textToFind exactly.
                    If sWord.Trim.ToLower = textToFind.ToLower Then
                        countMatch += 1
                    End If

                    ' Scanning stops as soon as a second match is found, so the result is 0, 1 or
                    ' 2, and 2 means at least two occurrences.
                    If countMatch > 1 Then
                        Exit For
                    End If
                Next

                Tracehelp.FinTrace(Me.GetType.ToString, "FindText", "Retour :" & countMatch)
                Return countMatch

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw
            Catch ex As Exception
                ' Failures reuse the FindText_2 message and Common_findtext_2_error code, so in
                ' the log they read like errors of the TextRange2 FindText.
                Dim FindText_2_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                FindText_2_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType.ToString, ex)
                FindText_2_Error.ErrorNumber = enuExceptionNumber.Common_findtext_2_error
                Trace.TraceError("Error : " & FindText_2_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "FindText")
                Throw FindText_2_Error
            End Try
        End Function

        ''' <summary>
        ''' Recherche la position du mot recherché dans un paragraphe localisé par l'index de départ
        ''' </summary>
        ''' <param name="textRange">Bloc de texte</param>
        ''' <param name="textFind">Texte devant être recherché</param>
        ''' <param name="startIndex">Index du mot dans le bloc de texte à partir duquel la recherche doit débuter</param>
        ''' <returns>Position du mot recherché, sinon 0</returns>
        Public Function GetTextPosition(ByVal textRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal textFind As String, ByVal startIndex As Integer) As Integer
            Dim index As Integer = 0
            Dim position As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                ' A start beyond the word count skips the scan and returns 0; with five words and
                ' startIndex 6 the loop is never entered.
                If startIndex <= textRange.Words(-1, -1).Count Then
                    ' Returns the first matching index at or after startIndex, so a caller can
                    ' walk successive occurrences by passing the previous position plus one.
                    For index = startIndex To textRange.Words.Count
                        ' Ignores case and accepts the word with or without one trailing space.
                        ' With the words "Le ", "chat ", "dort" and textFind "chat", startIndex 1
                        ' returns 2 and startIndex 3 returns 0.
                        If textRange.Words(index, -1).Text.ToLower = textFind.ToLower Or textRange.Words(index, -1).Text.ToLower = textFind.ToLower + " " Then
                            position = index
                            Exit For
                        End If
                    Next
                    ' After a loop that ran to its end without Exit For, index is one past the
                    ' count and position is forced to 0; after an early exit index equals the
                    ' match and position is kept.
                    If index > textRange.Words(-1, -1).Count Then
                        position = 0
                    End If
                Else
                    position = 0
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & position)
                Return position
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                ' Wrapped with the Common_gettextposition_1_error code and logged before being
                ' thrown.
                Dim CountFindTextError As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                CountFindTextError = New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_1 de la classe : " & Me.GetType.ToString, ex)
                CountFindTextError.ErrorNumber = enuExceptionNumber.Common_gettextposition_1_error
                Trace.TraceError("Error : " & CountFindTextError.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw CountFindTextError
            End Try
        End Function


        ''' <summary>
        ''' Recherche la position du mot recherché dans un paragraphe à partir de l'index de départ
        ''' </summary>
        ''' <param name="textRange">Bloc de texte</param>
        ''' <param name="textFind">Texte devant être recherché</param>
        ''' <param name="indexStart">Index du mot dans le bloc de texte à partir duquel la recherche doit débuter</param>
        ''' <returns>Position du mot recherché, sinon 0</returns>
        Public Function GetTextPosition(ByVal textRange As TextRange2, ByVal textFind As String, ByVal indexStart As Integer) As Integer
            Dim index As Integer = 0
            Dim position As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                ' Same search as the TextRange overload, over a TextRange2, with the word count
                ' taken from Words(True).
                If indexStart <= textRange.Words(True).Count Then
                    For index = indexStart To textRange.Words(True).Count
                        ' Case-insensitive; the word matches as is or followed by one space, while
                        ' any other trailing characters prevent a match.
                        If textRange.Words(index, -1).Text.ToLower = textFind.ToLower Or textRange.Words(index, -1).Text.ToLower = textFind.ToLower & " " Then
                            position = index
                            Exit For
                        End If
                    Next
                    ' Zero when the loop ran to its end without finding the word.
                    If index > textRange.Words(True).Count Then
                        position = 0
                    End If
                Else
                    position = 0
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & position)
                Return position
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                ' Wrapped with the Common_gettextposition_2_error code.
                Dim getTextPosition_2_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                getTextPosition_2_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                getTextPosition_2_Error.ErrorNumber = enuExceptionNumber.Common_gettextposition_2_error
                Trace.TraceError("Error : " & getTextPosition_2_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw getTextPosition_2_Error
            End Try
        End Function

        ''' <summary>
        ''' Recherche la position du mot recherché dans un paragraphe à partir de l'index de départ
        ''' </summary>
        ''' <param name="textRange">Bloc de texte</param>
        ''' <param name="indexParagraph">Index du paragraphe dans le bloc de texte</param>
        ''' <param name="textFind">Texte devant être recherché</param>
        ''' <param name="indexStart">Index du mot dans le bloc de texte à partir duquel la recherche doit débuter</param>
        ''' <returns>Position du mot recherché, sinon 0</returns>
        Public Function GetTextPosition(ByVal textRange As TextRange2, ByVal indexParagraph As Integer, ByVal textFind As String, ByVal indexStart As Integer) As Integer
            Dim index As Integer = 0
            Dim position As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetTextPosition")
            Try
                ' Searches only inside paragraph indexParagraph of the range; the returned index
                ' counts words within that paragraph, not within the whole range.
                If indexStart <= textRange.Paragraphs(indexParagraph).Words(True).Count Then
                    For index = indexStart To textRange.Paragraphs(indexParagraph).Words(True).Count
                        ' Unlike the other two overloads, both sides are trimmed before the
                        ' case-insensitive comparison, so spaces around the word or textFind do
                        ' not matter.
                        If textRange.Paragraphs(indexParagraph).Words(index, -1).Text.ToLower.Trim = textFind.ToLower.Trim Then
                            position = index
                            Exit For
                        End If
                    Next
                    If index > textRange.Words(True).Count Then
                        position = 0
                    End If
                Else
                    position = 0
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition", "Retour : " & position)
                Return position
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw
            Catch ex As Exception
                ' Uses the GetTextPosition_2 message and code, so its failures are logged like
                ' those of the TextRange2 overload above.
                Dim getTextPosition_2_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                getTextPosition_2_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                getTextPosition_2_Error.ErrorNumber = enuExceptionNumber.Common_gettextposition_2_error
                Trace.TraceError("Error : " & getTextPosition_2_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTextPosition")
                Throw getTextPosition_2_Error
            End Try
        End Function
        ''' <summary>
        ''' Récupération depuis le Modèle d'un object CustomLayout spécifique
        ''' </summary>
        Public Function GetMasterCustomLayout(ByVal dispositionName As String, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal numMaster As Integer = 1) As Microsoft.Office.Interop.PowerPoint.CustomLayout
            ' Stays Nothing when no layout name matches, and Nothing is then returned.
            Dim oMasterLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
            Dim indexLayout As Integer
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetMasterCustomLayout")
            Try
                ' numMaster is a 1-based index into presentation.Designs and defaults to the first
                ' design; an index the collection rejects fails in the COM call and ends in the
                ' wrapped exception below.
                For indexLayout = 1 To presentation.Designs(numMaster).SlideMaster.CustomLayouts.Count
                    ' The name comparison is exact and case-sensitive, and when several layouts
                    ' share a name the first one wins.
                    If presentation.Designs(numMaster).SlideMaster.CustomLayouts(indexLayout).Name = dispositionName Then
                        oMasterLayout = presentation.Designs(numMaster).SlideMaster.CustomLayouts(indexLayout)
                        Exit For
                    End If
                Next
                Tracehelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout", "oMasterLayout")
                Return oMasterLayout
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout")
                Throw
            Catch ex As Exception
                ' Wrapped with the Common_getmastercustomlayout_error code.
                Dim GetMasterCustomLayout_Error As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                GetMasterCustomLayout_Error = New WindowsApplicationException("Une erreur est survenue durant la phase du GetMasterCustomLayout de la classe : " & Me.GetType.ToString, ex)
                GetMasterCustomLayout_Error.ErrorNumber = enuExceptionNumber.Common_getmastercustomlayout_error
                Trace.TraceError("Error : " & GetMasterCustomLayout_Error.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "GetMasterCustomLayout")
                Throw GetMasterCustomLayout_Error
            End Try
        End Function

        ''' <summary>
        ''' Lists chart shapes as GraphResult entries in slide-then-shape order. A slideNumber of -1
        ''' scans every slide, and any other value scans only that slide. Each entry records the
        ''' 1-based slide and shape indexes and the tag check result.
        ''' </summary>
        Public Function GetGraphCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal slideNumber As Integer = -1) As List(Of GraphResult)
            Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
            Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            ' One Tag instance serves the CheckTag call made for every shape.
            Dim oTag As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bIsGraph As Boolean = False
            Dim bIsTag As Boolean = False
            Dim nCount As Integer = 0
            Dim ishapeIndex As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetGraphCount")
            Try
                If slideNumber = -1 Then
                    For iSlide As Integer = 1 To presentation.Slides.Count
                        oSlide = presentation.Slides(iSlide)
                        For iShape As Integer = 1 To oSlide.Shapes.Count
                            oShape = oSlide.Shapes(iShape)
                            bIsGraph = False
                            ' Only top-level shapes are classified; a chart inside a group shape
                            ' matches no case here and is not listed.
                            Select Case oShape.Type
                                Case MsoShapeType.msoChart
                                    bIsGraph = True
                                ' Embedded OLE objects count only when their ProgID is one of the
                                ' two chart ProgIDs below; any other embedded object is ignored.
                                Case MsoShapeType.msoEmbeddedOLEObject
                                    ' On vérifie que c'est un objet graphique
                                    If oShape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse oShape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                        bIsGraph = True
                                    End If
                                ' Placeholders count when HasChart reports msoTrue.
                                Case MsoShapeType.msoPlaceholder
                                    If oShape.HasChart = MsoTriState.msoTrue Then
                                        bIsGraph = True
                                    End If
                            End Select
                            ' The tag check runs for every shape, not just charts, and IsTag
                            ' becomes True when CheckTag(oShape, "") returns False.
                            If oTag.CheckTag(oShape, "") = False Then
                                bIsTag = True
                            Else
                                bIsTag = False
                            End If
                            ' ishapeIndex always equals iShape, so ShapeNumber and indexShape of
                            ' each entry hold the same value.
                            ishapeIndex = iShape
                            If bIsGraph Then
                                nCount += 1
                                ' If slide 2 holds a chart as its third shape, the list gains
                                ' GraphResult(2, 3, bIsTag, 3).
                                oList.Add(New GraphResult(iSlide, iShape, bIsTag, ishapeIndex))
                            End If
                        Next
                    Next
                Else
                    ' Single-slide branch; an out-of-range slideNumber fails in the Slides call
                    ' and is wrapped below, and entries carry slideNumber as passed.
                    For iShape As Integer = 1 To presentation.Slides(slideNumber).Shapes.Count
                        oShape = presentation.Slides(slideNumber).Shapes(iShape)
                        bIsGraph = False
                        Select Case oShape.Type
                            Case MsoShapeType.msoChart
                                bIsGraph = True
                            Case MsoShapeType.msoEmbeddedOLEObject
                                ' On vérifie que c'est un objet graphique
                                If oShape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse oShape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                    bIsGraph = True
                                End If
                            Case MsoShapeType.msoPlaceholder
                                If oShape.HasChart = MsoTriState.msoTrue Then
                                    bIsGraph = True
                                End If
                        End Select
                        If oTag.CheckTag(oShape, "") = False Then
                            bIsTag = True
                        Else
                            bIsTag = False
                        End If
                        ishapeIndex = iShape
                        If bIsGraph Then
                            oList.Add(New GraphResult(slideNumber, iShape, bIsTag, ishapeIndex))
                        End If
                    Next
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphCount")
                Throw
            Catch ex As Exception
                ' Wrapped with Common_getgraphcount_error; this message does not include the class
                ' name.
                Dim getGraphCountError As WindowsApplicationException
                getGraphCountError = New WindowsApplicationException("Une erreur est survenue durant la fonction GetGraphCount", ex)
                getGraphCountError.ErrorNumber = enuExceptionNumber.Common_getgraphcount_error
                Trace.TraceError("Error : " & getGraphCountError.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "GetGraphCount")
                Throw getGraphCountError
            End Try
        End Function

        ''' <summary>
        ''' Same scan and result layout as GetGraphCount, but it selects table shapes and
        ''' placeholders whose HasTable is msoTrue; SlideNumber -1 means every slide.
        ''' </summary>
        Public Function GetTableCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal SlideNumber As Integer = -1) As List(Of GraphResult)
            Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
            Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim oTag As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bIsGraph As Boolean = False
            Dim bIsTag As Boolean = False
            Dim nCount As Integer = 0
            Dim ishapeIndex As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetTableCount")
            Try
                If SlideNumber = -1 Then
                    For iSlide As Integer = 1 To presentation.Slides.Count
                        oSlide = presentation.Slides(iSlide)
                        For iShape As Integer = 1 To oSlide.Shapes.Count
                            oShape = oSlide.Shapes(iShape)
                            bIsGraph = False
                            Select Case oShape.Type
                                Case MsoShapeType.msoPlaceholder
                                    If oShape.HasTable = MsoTriState.msoTrue Then
                                        bIsGraph = True
                                    End If
                                Case MsoShapeType.msoTable
                                    bIsGraph = True
                            End Select
                            ' As in the chart scan, IsTag is True when CheckTag(oShape, "")
                            ' returns False, and the check runs for every shape.
                            If oTag.CheckTag(oShape, "") = False Then
                                bIsTag = True
                            Else
                                bIsTag = False
                            End If
                            ishapeIndex = iShape
                            If bIsGraph Then
                                nCount += 1
                                oList.Add(New GraphResult(iSlide, iShape, bIsTag, ishapeIndex))
                            End If
                        Next
                    Next
                Else
                    For iShape As Integer = 1 To presentation.Slides(SlideNumber).Shapes.Count
                        oShape = presentation.Slides(SlideNumber).Shapes(iShape)
                        bIsGraph = False
                        Select Case oShape.Type
                            Case MsoShapeType.msoPlaceholder
                                If oShape.HasTable = MsoTriState.msoTrue Then
                                    bIsGraph = True
                                End If
                            Case MsoShapeType.msoTable
                                bIsGraph = True
                        End Select
                        If oTag.CheckTag(oShape, "") = False Then
                            bIsTag = True
                        Else
                            bIsTag = False
                        End If
                        ishapeIndex = iShape
                        If bIsGraph Then
                            oList.Add(New GraphResult(SlideNumber, iShape, bIsTag, ishapeIndex))
                        End If
                    Next
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTableCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTableCount")
                Throw
            Catch ex As Exception
                ' Reuses Common_getgraphcount_error, so table scan failures carry the same code as
                ' chart scan failures.
                Dim getGraphCountError As WindowsApplicationException
                getGraphCountError = New WindowsApplicationException("Une erreur est survenue durant la fonction GetTableCount", ex)
                getGraphCountError.ErrorNumber = enuExceptionNumber.Common_getgraphcount_error
                Trace.TraceError("Error : " & getGraphCountError.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "GetTableCount")
                Throw getGraphCountError
            End Try
        End Function

        ''' <summary>
        ''' Same scan as GetGraphCount for SmartArt: shapes of type msoSmartArt, and placeholders
        ''' whose HasSmartArt is msoTrue.
        ''' </summary>
        Public Function GetSmartArtCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal SlideNumber As Integer = -1) As List(Of GraphResult)
            Dim oSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
            Dim oShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
            Dim oTag As New Tag
            Dim oList As New List(Of GraphResult)
            Dim bIsGraph As Boolean = False
            Dim bIsTag As Boolean = False
            Dim nCount As Integer = 0
            Dim ishapeIndex As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "GetSmartArtCount")
            Try
                If SlideNumber = -1 Then
                    For iSlide As Integer = 1 To presentation.Slides.Count
                        oSlide = presentation.Slides(iSlide)
                        For iShape As Integer = 1 To oSlide.Shapes.Count
                            oShape = oSlide.Shapes(iShape)
                            bIsGraph = False
                            Select Case oShape.Type
                                Case MsoShapeType.msoPlaceholder
                                    If oShape.HasSmartArt = MsoTriState.msoTrue Then
                                        bIsGraph = True
                                    End If
                                Case MsoShapeType.msoSmartArt
                                    bIsGraph = True
                            End Select
                            If oTag.CheckTag(oShape, "") = False Then
                                bIsTag = True
                            Else
                                bIsTag = False
                            End If
                            ishapeIndex = iShape
                            If bIsGraph Then
                                nCount += 1
                                oList.Add(New GraphResult(iSlide, iShape, bIsTag, ishapeIndex))
                            End If
                        Next
                    Next
                Else
                    For iShape As Integer = 1 To presentation.Slides(SlideNumber).Shapes.Count
                        oShape = presentation.Slides(SlideNumber).Shapes(iShape)
                        bIsGraph = False
                        Select Case oShape.Type
                            Case MsoShapeType.msoPlaceholder
                                If oShape.HasSmartArt = MsoTriState.msoTrue Then
                                    bIsGraph = True
                                End If
                            Case MsoShapeType.msoSmartArt
                                bIsGraph = True
                        End Select
                        If oTag.CheckTag(oShape, "") = False Then
                            bIsTag = True
                        Else
                            bIsTag = False
                        End If
                        ishapeIndex = iShape
                        If bIsGraph Then
                            oList.Add(New GraphResult(SlideNumber, iShape, bIsTag, ishapeIndex))
                        End If
                    Next
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount", "oList")
                Return oList
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount")
                Throw
            Catch ex As Exception
                ' Also tagged Common_getgraphcount_error, like the chart and table scans.
                Dim getGraphCountError As WindowsApplicationException
                getGraphCountError = New WindowsApplicationException("Une erreur est survenue durant la fonction GetSmartArtCount", ex)
                getGraphCountError.ErrorNumber = enuExceptionNumber.Common_getgraphcount_error
                Trace.TraceError("Error : " & getGraphCountError.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "GetSmartArtCount")
                Throw getGraphCountError
            End Try
        End Function

        ''' <summary>
        ''' Returned by the three shape scans; the positions are 1-based indexes into Slides and
        ''' Shapes, so they stop pointing at the same shape once slides or shapes are added, removed
        ''' or reordered.
        ''' </summary>
        Public Structure GraphResult
            Public SlideNumber As Integer
            Public ShapeNumber As Integer
            Public IsTag As Boolean
            Public indexShape As Integer
            ''' <summary>
            ''' Copies its four arguments into the fields in the same order; the scans pass the
            ''' shape index twice.
            ''' </summary>
            Public Sub New(ByVal iSlideNumber As Integer, ByVal iShapeNumber As Integer, ByVal bTag As Boolean, ByVal ishapeIndex As Integer)
                Me.SlideNumber = iSlideNumber
                Me.ShapeNumber = iShapeNumber
                Me.IsTag = bTag
                Me.indexShape = ishapeIndex
            End Sub
        End Structure

        ''' <summary>
        ''' Error numbers attached to the wrapped exceptions raised by this class;
        ''' Common_getgraphcount_error is shared by the chart, table and SmartArt scans.
        ''' </summary>
        Friend Enum enuExceptionNumber
            Common_findtext_1_error = 74532367
            Common_findtext_2_error = 74532368
            Common_gettextposition_1_error = 74532369
            Common_gettextposition_2_error = 74532370
            Common_getmastercustomlayout_error = 74532345
            Common_getgraphcount_error = 74532346
            Common_countparagraphs_error = 74532347

        End Enum

        ''' <summary>
        ''' Fonction récupérant le nombre de paragraphes créés. Le séparateur de paragraphe est le retour chariot
        ''' </summary>
        Public Function CountParagraphs(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal iShape As Integer) As Integer
            Dim nCount As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountParagraphs")
            Try
                ' Slide and shape are 1-based indexes; the count comes from the paragraphs of the
                ' shape's text frame.
                nCount = presentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs.Count
                ' When the last paragraph still ends with a carriage return, one more is counted
                ' for the empty line after it: a Count of 2 whose last paragraph is "B" followed
                ' by vbCr returns 3.
                If presentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs(nCount).Text.EndsWith(vbCr) Then
                    nCount += 1
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "CountParagraphs", "Retour : " & nCount)
                Return nCount
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountParagraphs")
                Throw
            Catch ex As Exception
                ' Wrapped with the Common_countparagraphs_error code and logged before being
                ' thrown.
                Dim countParagraphError As WindowsApplicationException
                ' Ecriture dans le journal de l'erreur
                countParagraphError = New WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType.ToString, ex)
                countParagraphError.ErrorNumber = enuExceptionNumber.Common_countparagraphs_error
                Trace.TraceError("Error : " & countParagraphError.ToString)
                ' Levée de l'exception
                Tracehelp.FinTrace(Me.GetType.ToString, "CountParagraphs")
                Throw countParagraphError
            End Try
        End Function

        ''' <summary>
        ''' combine URL with Paths
        ''' </summary>
        Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String
            Dim sCombine As String = sBaseUrl
            Dim oUri As Uri
            Dim cSeparator As Char = "/"c

            ' Strips trailing slashes and then trailing backslashes from the base, so "a/\" loses
            ' only its backslash because the slash trim runs first.
            sCombine = sCombine.TrimEnd(New Char() {"/"c}).TrimEnd(New Char() {"\"c})
            ' The scheme is read from the untrimmed base, and the Uri constructor throws for a
            ' relative or malformed base; there is no try block, so that exception reaches the
            ' caller.
            oUri = New Uri(sBaseUrl)
            ' File URIs are joined with backslashes, all others with forward slashes.
            If oUri.Scheme = Uri.UriSchemeFile Then
                cSeparator = "\"c
            End If
            For Each sPath As String In sPaths
                ' Each segment loses its leading separators and is appended after exactly one
                ' separator, while its trailing separators are kept. A base ending in "api/" with
                ' segments "/v1" and "items" yields a result ending in "api/v1/items".
                sCombine = String.Format("{0}{2}{1}", sCombine, sPath.TrimStart(New Char() {cSeparator}), cSeparator)
            Next
            ' With no segments, the base comes back without its trailing separators.
            Return sCombine
        End Function

        ''' <summary>
        ''' Retourne le substring de la chaine passée en paramètre
        ''' </summary>
        ''' <param name="text">Chaine à traiter</param>
        ''' <param name="startIndex">Index de début</param>
        ''' <param name="length">Longueur souhaitée</param>
        ''' <returns>Substring</returns>
        Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
            ' Only an out-of-range start or length becomes an empty result, so ("abc", 1, 5)
            ' returns an empty string rather than "bc"; a Nothing text still throws.
            Try
                Return text.Substring(startIndex, length)
            Catch ex As ArgumentOutOfRangeException
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Walks the application's window tree down to a NetUIHWND control and invokes the default
        ''' action of an accessible item named by a resource string. It does so only when another
        ''' resource-named item is present.
        ''' </summary>
        Public Sub disableBackstageMode(ByVal resources As Client.Plugin.Base.V1.ResourceManager)
            Dim dialogBox As New DialogBox
            Dim UIObject As New UIManager
            Dim hwndWindow, hwndFullpagehost, hwndNetuihwnd As IntPtr
            Dim oWindow, oButton As Accessibility.IAccessible

            ' The top-level window is found by a caption built from the active window caption plus
            ' a fixed suffix, and by window class, so the lookup depends on that caption format.
            hwndWindow = dialogBox.findHwndWindow(My.Component.ApplicationManager.Application.ActiveWindow.Caption & " - PowerPoint", "PPTFrameClass")
            ' Descends from the frame to its FullpageUIHost child and then to the NetUIHWND child
            ' inside it, matching by class name only.
            hwndFullpagehost = dialogBox.findHwndWindowEx(hwndWindow, "", "FullpageUIHost")

            hwndNetuihwnd = dialogBox.findHwndWindowEx(hwndFullpagehost, "", "NetUIHWND")

            ' Only the innermost handle is checked; when it is zero nothing further is done.
            If hwndNetuihwnd <> System.IntPtr.Zero Then
                ' Gets the accessible client object of that window so its items can be searched by
                ' name.
                oWindow = UIObject.getAccessibleObjectFromWindow(hwndNetuihwnd, UIManager.OBJID.CLIENT)
                If Not oWindow Is Nothing Then
                    ' The item named by Var_BackstageMode serves only as a presence check; the
                    ' button is searched separately under the Var_BackstageButton resource name.
                    If Not UIObject.FindAccessibleItem(resources.GetStringValue("Var_BackstageMode"), oWindow) Is Nothing Then
                        oButton = UIObject.FindAccessibleItem(resources.GetStringValue("Var_BackstageButton"), oWindow)
                        If Not oButton Is Nothing Then
                            Try
                                ' Errors from the default action are ignored, so the sub returns
                                ' normally whether or not the action succeeded.
                                oButton.accDoDefaultAction(0)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Namespace
