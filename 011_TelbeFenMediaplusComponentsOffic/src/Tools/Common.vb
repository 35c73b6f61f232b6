' Shared helpers for a PowerPoint add-in. They count and locate words in PowerPoint text ranges,
' find a custom layout by name, list the chart, table and SmartArt shapes of a presentation, and
' count a shape's paragraphs. They also join URL or path parts, close Explorer windows, delete
' working subfolders and dismiss the backstage view through accessibility. The methods share no
' instance state, so any one can be called on its own, in any order. Most of them open a trace
' with Tracehelp.DebutTrace and close it with FinTrace on every exit. In those methods a
' WindowsApplicationException passes through unchanged, while any other exception is wrapped with
' a number from enuExceptionNumber and logged with Trace.TraceError.
Namespace Tools
''' <summary>
''' Slide, shape, word and paragraph indexes passed to or returned by these methods are 1-based,
''' following the Office collections they index, and 0 is used as the "not found" position.
''' </summary>
Public Class Common

#Region "enuExceptionNumber"
    ''' <summary>
    ''' ErrorNumber values set on the wrapped exceptions, so a logged error can be traced back to
    ''' the helper that raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        Common_FindText_1_Error = 22493310
        Common_FindText_2_Error = 22493311
        Common_GetTextPosition_1_Error = 22493312
        Common_GetTextPosition_2_Error = 22493313
        Common_GetMasterCustomLayout_Error = 22493314
        Common_GetGraphCount_Error = 22493315
        Common_CountParagraphs_Error = 22493316
    End Enum
#End Region
#Region "structure GraphResult"

    ''' <summary>
    ''' One hit from GetGraphCount, GetTableCount or GetSmartArtCount: the slide and the shape
    ''' position on that slide where a matching shape was found. Fields declared with Dim in a
    ''' Structure are public.
    ''' </summary>
    Public Structure GraphResult
        Dim SlideNumber As Integer
        Dim ShapeNumber As Integer
        ''' <summary>
        ''' Set to True when Tag.CheckTag(shape, "") returns False, so its meaning is the inverse of
        ''' that call's result.
        ''' </summary>
        Dim IsTag As Boolean
        ''' <summary>
        ''' The three listing methods fill this with the same loop index as ShapeNumber, so the two
        ''' fields hold equal values in every result they build.
        ''' </summary>
        Dim indexShape As Integer
        Public Sub New(ByVal iSlideNumber As Integer, ByVal iShapeNumber As Integer, ByVal bTag As Boolean, ByVal ishapeIndex As Integer)
            SlideNumber = iSlideNumber
            ShapeNumber = iShapeNumber
            IsTag = bTag
            indexShape = ishapeIndex
        End Sub
    End Structure

#End Region
#Region "closeExplorers"
    ''' <summary>
    ''' Closes File Explorer windows showing a folder below the exercise folder named by the
    ''' "JalralorExercise_Folder" resource. A window whose path ends with that folder name stays
    ''' open, while a window showing any path that merely contains the name elsewhere is closed.
    ''' </summary>
    Public Sub closeExplorers(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
        Dim objShellWindows As New SHDocVw.ShellWindows
        Dim objInternetExplorer As SHDocVw.InternetExplorer
        ' ShellWindows enumerates both Explorer and Internet Explorer windows, so the executable
        ' name is used to keep only Explorer ones.
        For Each objInternetExplorer In objShellWindows
            ' FullName is the host executable's path, and lowercasing makes the comparison with
            ' "explorer" case-insensitive.
            Dim sProgramName As String = System.IO.Path.GetFileNameWithoutExtension(objInternetExplorer.FullName).ToLower()
            If sProgramName = "explorer" Then
                ' An empty LocationURL would make the Uri constructor throw, so such windows (for
                ' example virtual folders) are skipped.
                If objInternetExplorer.LocationURL <> "" Then
                    Dim uri As New System.Uri(objInternetExplorer.LocationURL)
                    If uri.IsFile Then
                        ' Both checks are case-insensitive on the local path. For example, with a
                        ' folder value F, a path ending in "\F" is kept, but "...\F\sub" contains
                        ' F without ending with it and is closed.
                        If Not uri.LocalPath.ToLower.EndsWith(resources.GetBaseStringValue("JalralorExercise_Folder").ToLower) And uri.LocalPath.ToLower.Contains(resources.GetBaseStringValue("JalralorExercise_Folder").ToLower) Then
                            objInternetExplorer.Quit()
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#End Region
#Region "deleteMESFolders"
    ''' <summary>
    ''' Deletes, recursively, every subfolder of the working folder whose name starts with the
    ''' "Var_MES_Reference" value minus its last five characters. A failure on one folder is
    ''' swallowed so the others are still tried.
    ''' </summary>
    Public Sub deleteMESFolders(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.ResourceManager, ByVal paths As Component.Paths) 'DM-576
        'MP-947 => STA DO7 Chap.4 Diapo.4 pointillés
        'Modification résultant d'une amélioration de la MP-859 ou on avait introduit un bug bloquant
        'En effet : la suppression du dossier MESDIR pour assurer l'étape 5 de la séquence de STA pour la version MP/PowerPoint/Office2003 
        ' posait un problème récurrent de suppression de dossier.
        ' le dossier MESDIR constitué de 2 niveau de dossiers "MESDIR\MESDIR" posait problème au niveau de la suppression du deuxième niveau de dossier "MESDIR".
        'La ligne de code introduite corrige le problème en s'assurant que le répertoire à supprimer ne soit pas en score-pattern mais bien en MESDIR pur et dur
        Dim diInfo As New System.IO.DirectoryInfo(paths.WorkingFolder(resources))
        ' Only direct subfolders are examined; files in the working folder are left alone.
        For Each d As System.IO.DirectoryInfo In diInfo.GetDirectories
            Try
                ' The prefix is the reference value without its last five characters, compared
                ' case-insensitively. For a 12-character reference, the first 7 characters form
                ' the prefix. A reference shorter than five characters makes Substring throw,
                ' which the empty Catch absorbs, so nothing is deleted.
                If d.Name.ToLower.StartsWith(resources.GetStringValue("Var_MES_Reference").ToLower.Substring(0, resources.GetStringValue("Var_MES_Reference").Length - 5)) Then
                    d.Delete(True)
                End If
                ' The one-second pause runs after every subfolder, whether or not it was deleted,
                ' so a folder with N subfolders takes at least N seconds.
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
            End Try
        Next
    End Sub
#End Region
#Region "getSlideShowWindowPresentation"
    ''' <summary>
    ''' Returns the application's slide show window belonging to the given presentation, found by
    ''' comparing it with presentation.SlideShowWindow. The result is Nothing when none matches.
    ''' </summary>
    Public Function getSlideShowWindowPresentation(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation) As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Try
            For Each objSSW As Microsoft.Office.Interop.PowerPoint.SlideShowWindow In My.Component.ApplicationManager.Application.SlideShowWindows
                ' The presentation's SlideShowWindow is read again on each pass and compared with
                ' Equals against each running slide show window.
                If objSSW.Equals(presentation.SlideShowWindow) Then Return objSSW
            Next
            Return Nothing
        Catch ex As Exception
            ' Any exception, including one raised while reading the presentation's slide show
            ' window, yields Nothing instead of propagating, so callers must test for Nothing.
            Return Nothing
        End Try
    End Function
#End Region
#Region "FindText"
    ''' <summary>
    ''' Counts how many words (or adjacent word pairs when twoWords is True) equal textToFind after
    ''' trimming. The comparison is case-sensitive in this overload. An empty range returns 0.
    ''' </summary>
    Public Function FindText(ByVal textRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal textToFind As String, Optional ByVal twoWords As Boolean = False) As Integer
        Dim count As Integer = 0
        Dim index As Integer
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "FindText")
        Try
            If twoWords Then
                ' Stops one short of the last word so that Words(index + 1) stays in range. With 4
                ' words, the pairs checked are (1,2), (2,3) and (3,4).
                For index = 1 To textRange.Words().Count - 1
                    ' The pair is joined before trimming, so any space carried by the first word
                    ' stays inside. textToFind must therefore include the separating space, as in
                    ' "le monde", to match.
                    If (textRange.Words(index).Text + textRange.Words(index + 1).Text).Trim = textToFind Then
                        count += 1
                    End If
                Next
            Else

                ' Each word's text is trimmed so a trailing space or paragraph mark does not
                ' prevent an exact match.
                For index = 1 To textRange.Words().Count
                    ' If words equals > count
                    If textRange.Words(index).Text.Trim = textToFind Then
                        count += 1
                    End If
                Next
            End If
            ' Return count
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText", "Retour : " & count)
            Return count
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du FindText_1 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_FindText_1_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' TextRange2 version of FindText. It works the same way but lowercases both sides, so matching
    ''' ignores case. For example, "Paris" matches a word "paris ".
    ''' </summary>
    Public Function FindText(ByVal textRange As Microsoft.Office.Core.TextRange2, ByVal textToFind As String, Optional ByVal hasTwoWords As Boolean = False) As Integer
        Dim count As Integer = 0
        Dim index As Integer
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "FindText")
        Try
            If hasTwoWords Then
                For index = 1 To textRange.Words().Count - 1
                    ' As in the other overload, the joined pair keeps its inner space, so only the
                    ' outer ends are trimmed before the case-insensitive comparison.
                    If (textRange.Words(index).Text + textRange.Words(index + 1).Text).Trim().ToLower = textToFind.ToLower Then
                        count += 1
                    End If
                Next
            Else

                For index = 1 To textRange.Words().Count
                    ' If words equals > count
                    If textRange.Words(index).Text.Trim().ToLower = textToFind.ToLower Then
                        count += 1
                    End If
                Next
            End If
            ' Return count
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText", "Retour :" & count)
            Return count
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_FindText_2_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw newEx
        End Try
    End Function
    ''' <summary>
    ''' Slides a window of countTextRangeWord consecutive words along the range and counts windows
    ''' whose joined, trimmed text equals textToFind, ignoring case. It stops at the second match,
    ''' so the result is 0, 1 or 2 and serves to tell "absent", "once" and "more than once" apart.
    ''' </summary>
    Public Function FindMoreWords(ByVal textRange As Microsoft.Office.Core.TextRange2, ByVal textToFind As String, ByVal countTextRangeWord As Integer) As Integer
        Dim index As Integer
        Dim indexFor As Integer = 0
        Dim sWords As String
        Dim count As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "FindText")
        Try
            ' Windows start at word 1 up to the next-to-last word, so a range of one word is never
            ' examined and returns 0.
            For index = 1 To textRange.Words().Count - 1
                sWords = ""
                ' With countTextRangeWord = 3 and index = 2, words 2, 3 and 4 are joined, and
                ' their spaces come from the words themselves.
                For indexFor = index To index + countTextRangeWord - 1
                    ' Only indexes up to the word count are added, so windows near the end hold
                    ' fewer words than requested.
                    If indexFor <= textRange.Words().Count Then
                        sWords += textRange.Words(indexFor).Text()
                    End If
                Next
                If sWords.Trim().ToLower = textToFind.ToLower Then
                    count += 1
                End If
                ' Reaching 2 ends the scan early, since callers only need to know whether the
                ' phrase repeats.
                If count > 1 Then
                    Exit For
                End If
            Next
            ' Return count
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText", "Retour :" & count)
            Return count
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du FindText_2 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_FindText_2_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "FindText")
            Throw newEx
        End Try
    End Function
#End Region
#Region "GetTextPosition"

    ''' <summary>
    ''' Returns the 1-based index of the first word at or after startIndex whose lowercased text
    ''' equals textFind, with or without one trailing space. It returns 0 when there is no match or
    ''' when startIndex is past the last word.
    ''' </summary>
    Public Function GetTextPosition(ByVal textRange As Microsoft.Office.Interop.PowerPoint.TextRange, ByVal textFind As String, ByVal startIndex As Integer) As Integer
        Dim index As Integer
        Dim localStart As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetTextPosition")
        Try
            ' A start beyond the word count skips the search entirely and returns 0. For example,
            ' startIndex = 5 on a four-word range gives 0.
            If startIndex <= textRange.Words().Count Then
                For index = startIndex To textRange.Words().Count
                    ' Accepting textFind plus a space covers words followed by a space, for
                    ' example "chat " matches "chat". A word followed by punctuation or a line
                    ' break does not match.
                    If textRange.Words(index).Text.ToLower = textFind.ToLower Or textRange.Words(index).Text.ToLower = textFind.ToLower & " " Then
                        localStart = index
                        Exit For
                    End If
                Next
                ' When the loop ends without Exit For, index is one past the last word, which
                ' marks "not found".
                If index > textRange.Words().Count Then
                    localStart = 0
                End If
            Else
                localStart = 0
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition", "Retour : " & localStart)
            Return localStart
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_1 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetTextPosition_1_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw newEx
        End Try
    End Function
    ''' <summary>
    ''' TextRange2 counterpart of the previous GetTextPosition, with the same matching rules and 0
    ''' for "not found". For example, words "Le ", "chat ", "dort" with textFind "chat" and
    ''' indexStart 1 return 2.
    ''' </summary>
    Public Function GetTextPosition(ByVal textRange As Microsoft.Office.Core.TextRange2, ByVal textFind As String, ByVal indexStart As Integer) As Integer
        Dim index As Integer
        Dim localStart As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetTextPosition")
        Try
            If indexStart <= textRange.Words().Count Then
                For index = indexStart To textRange.Words().Count
                    ' Matching is case-insensitive and tolerates exactly one trailing space on the
                    ' word, not on textFind.
                    If textRange.Words(index).Text.ToLower = textFind.ToLower Or textRange.Words(index).Text.ToLower = textFind.ToLower & " " Then
                        localStart = index
                        Exit For
                    End If
                Next
                If index > textRange.Words().Count Then
                    localStart = 0
                End If
            Else
                localStart = 0
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition", "Retour : " & localStart)
            Return localStart
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetTextPosition_2_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw newEx
        End Try
    End Function
    ''' <summary>
    ''' Searches only within paragraph indexParagraph of the range, starting at word indexStart of
    ''' that paragraph. The result is the word's index inside that paragraph, not inside the whole
    ''' range.
    ''' </summary>
    Public Function GetTextPosition(ByVal textRange As Microsoft.Office.Core.TextRange2, ByVal indexParagraph As Integer, ByVal textFind As String, ByVal indexStart As Integer) As Integer
        Dim index As Integer
        Dim localStart As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetTextPosition")
        Try
            ' indexStart is checked against the paragraph's own word count, so a start beyond that
            ' paragraph returns 0.
            If indexStart <= textRange.Paragraphs(indexParagraph).Words().Count Then
                For index = indexStart To textRange.Paragraphs(indexParagraph).Words().Count
                    ' Here both sides are trimmed before the case-insensitive comparison, so
                    ' surrounding spaces on either the word or textFind are ignored.
                    If textRange.Paragraphs(indexParagraph).Words(index).Text.ToLower.Trim = textFind.ToLower.Trim Then
                        localStart = index
                        Exit For
                    End If
                Next
                ' localStart is only set on a match, so when no word matches the result stays 0
                ' whatever this test decides.
                If index > textRange.Words().Count Then
                    localStart = 0
                End If
            Else
                localStart = 0
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition", "Retour : " & localStart)
            Return localStart
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetTextPosition_2_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTextPosition")
            Throw newEx
        End Try
    End Function

#End Region
#Region "GetMasterCustomLayout"

    ''' <summary>
    ''' Looks up a custom layout by exact, case-sensitive name under the slide master of design
    ''' numMaster (1 by default). It returns the first match, or Nothing when no layout has that
    ''' name.
    ''' </summary>
    Public Function GetMasterCustomLayout(ByVal dispositionName As String, ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal numMaster As Integer = 1) As Microsoft.Office.Interop.PowerPoint.CustomLayout
        Dim index As Integer
        Dim oMasterLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout = Nothing
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetMasterCustomLayout")

        Try
            ' Designs is 1-based; a numMaster outside the design count raises a COM error that is
            ' wrapped with Common_GetMasterCustomLayout_Error.
            For index = 1 To presentation.Designs(numMaster).SlideMaster.CustomLayouts.Count
                ' Names are compared with "=", so a layout named "Titre" is not found when "titre"
                ' is requested.
                If presentation.Designs(numMaster).SlideMaster.CustomLayouts(index).Name = dispositionName Then
                    oMasterLayout = presentation.Designs(numMaster).SlideMaster.CustomLayouts(index)
                    Exit For
                End If
            Next
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetMasterCustomLayout", "oMasterLayout")
            Return oMasterLayout
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetMasterCustomLayout")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetMasterCustomLayout de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetMasterCustomLayout_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetMasterCustomLayout")
            Throw newEx
        End Try
    End Function

#End Region
#Region "GetGraphCount"
    ''' <summary>
    ''' Lists every chart shape as a GraphResult, in slide then shape order. slideNumber = -1 (the
    ''' default) scans all slides; any other value scans only that slide. An empty list means no
    ''' chart was found, and the list's Count gives the number of charts.
    ''' </summary>
    Public Function GetGraphCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal slideNumber As Integer = -1) As Generic.List(Of GraphResult)
        Dim slide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim inCounter As Integer
        Dim myTag As New Tag
        Dim bResult As New Generic.List(Of GraphResult)
        Dim objGraph As Boolean = False
        Dim bTag As Boolean = False
        Dim count As Integer = 0
        Dim shapeIndex As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetGraphCount")
        Try
            ' -1 is the sentinel for "whole presentation"; slide numbers passed otherwise are used
            ' directly as 1-based indexes.
            If slideNumber = -1 Then
                For slideIndex = 1 To presentation.Slides.Count
                    slide = presentation.Slides(slideIndex)
                    For shapeIndex = 1 To slide.Shapes.Count
                        shape = slide.Shapes(shapeIndex)
                        objGraph = False
                        ' A shape counts as a chart when it is a chart shape or a placeholder
                        ' holding a chart. An embedded OLE object also counts when its ProgID is
                        ' one of the two listed, which covers legacy Graph and Excel chart
                        ' objects.
                        Select Case shape.Type
                            Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                                If shape.HasChart = True Then
                                    objGraph = True
                                End If
                            Case Microsoft.Office.Core.MsoShapeType.msoChart
                                objGraph = True
                            Case Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject
                                ' ProgID comparison is exact and case-sensitive; other OLE objects
                                ' are ignored.
                                If shape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse shape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                    objGraph = True
                                End If
                        End Select

                        ' CheckTag runs for every shape, chart or not, and its result is inverted
                        ' into the IsTag flag stored with each hit.
                        If myTag.CheckTag(shape, "") = False Then
                            bTag = True
                        Else
                            bTag = False
                        End If
                        ' ShapeNumber and indexShape both receive the shape's position on its
                        ' slide, which stays valid only while shapes are not added or removed.
                        inCounter = shapeIndex
                        If objGraph = True Then
                            count = count + 1
                            bResult.Add(New GraphResult(slideIndex, shapeIndex, bTag, inCounter))
                        End If
                    Next
                Next
            Else
                ' Single-slide branch; the stored SlideNumber is the argument itself, and an
                ' out-of-range value raises a COM error that is wrapped.
                For shapeIndex = 1 To presentation.Slides(slideNumber).Shapes.Count
                    shape = presentation.Slides(slideNumber).Shapes(shapeIndex)
                    objGraph = False
                    Select Case shape.Type
                        Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                            If shape.HasChart = True Then
                                objGraph = True
                            End If
                        Case Microsoft.Office.Core.MsoShapeType.msoChart
                            objGraph = True
                        Case Microsoft.Office.Core.MsoShapeType.msoEmbeddedOLEObject
                            If shape.OLEFormat.ProgID = "MSGraph.Chart.8" OrElse shape.OLEFormat.ProgID = "Excel.Chart.8" Then
                                objGraph = True
                            End If
                    End Select

                    If myTag.CheckTag(shape, "") = False Then
                        bTag = True
                    Else
                        bTag = False
                    End If
                    inCounter = shapeIndex
                    If objGraph = True Then
                        ' Each hit keeps the given slide number, so results from several
                        ' single-slide calls can be merged and still point to their slides.
                        bResult.Add(New GraphResult(slideNumber, shapeIndex, bTag, inCounter))
                    End If
                Next
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetGraphCount", "oList")
            Return bResult
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetGraphCount")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction GetGraphCount", ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetGraphCount_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetGraphCount")
            Throw newEx
        End Try
    End Function
#End Region
#Region "GetTableCount"
    ''' <summary>
    ''' Same scan as GetGraphCount, but it keeps table shapes and placeholders holding a table. It
    ''' also takes -1 for all slides or a single 1-based slide number.
    ''' </summary>
    Public Function GetTableCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal SlideNumber As Integer = -1) As Generic.List(Of GraphResult)
        Dim slide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim inCounter As Integer
        Dim myTag As New Tag
        Dim bResult As New Generic.List(Of GraphResult)
        Dim objGraph As Boolean = False
        Dim bTag As Boolean = False
        Dim count As Integer = 0
        Dim shapeIndex As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetTableCount")
        Try
            If SlideNumber = -1 Then
                For slideIndex = 1 To presentation.Slides.Count
                    slide = presentation.Slides(slideIndex)
                    For shapeIndex = 1 To slide.Shapes.Count
                        shape = slide.Shapes(shapeIndex)
                        objGraph = False
                        Select Case shape.Type
                            Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                                ' A placeholder is kept only when it actually contains a table; an
                                ' empty table placeholder is skipped.
                                If shape.HasTable = True Then
                                    objGraph = True
                                End If
                            ' Embedded OLE objects are not considered here, unlike in
                            ' GetGraphCount.
                            Case Microsoft.Office.Core.MsoShapeType.msoTable
                                objGraph = True
                        End Select

                        If myTag.CheckTag(shape, "") = False Then
                            bTag = True
                        Else
                            bTag = False
                        End If
                        inCounter = shapeIndex
                        If objGraph = True Then
                            count = count + 1
                            bResult.Add(New GraphResult(slideIndex, shapeIndex, bTag, inCounter))
                        End If
                    Next
                Next
            Else
                For shapeIndex = 1 To presentation.Slides(SlideNumber).Shapes.Count
                    shape = presentation.Slides(SlideNumber).Shapes(shapeIndex)
                    objGraph = False
                    Select Case shape.Type
                        Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                            If shape.HasTable = True Then
                                objGraph = True
                            End If
                        Case Microsoft.Office.Core.MsoShapeType.msoTable
                            objGraph = True
                    End Select

                    ' The tag check and IsTag inversion follow the same rule as in GetGraphCount.
                    If myTag.CheckTag(shape, "") = False Then
                        bTag = True
                    Else
                        bTag = False
                    End If
                    inCounter = shapeIndex
                    If objGraph = True Then
                        bResult.Add(New GraphResult(SlideNumber, shapeIndex, bTag, inCounter))
                    End If
                Next
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTableCount", "oList")
            Return bResult
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTableCount")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction GetTableCount", ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetGraphCount_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetTableCount")
            Throw newEx
        End Try
    End Function
#End Region
#Region "GetSmartArtCount"
    ''' <summary>
    ''' Same scan again for SmartArt: SmartArt shapes and placeholders holding SmartArt, over all
    ''' slides when SlideNumber is -1 or over one slide otherwise.
    ''' </summary>
    Public Function GetSmartArtCount(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal SlideNumber As Integer = -1) As Generic.List(Of GraphResult)
        Dim slide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
        Dim shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
        Dim inCounter As Integer
        Dim myTag As New Tag
        Dim bResult As New Generic.List(Of GraphResult)
        Dim objGraph As Boolean = False
        Dim bTag As Boolean = False
        Dim count As Integer = 0
        Dim shapeIndex As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetSmartArtCount")
        Try
            If SlideNumber = -1 Then
                For slideIndex = 1 To presentation.Slides.Count
                    slide = presentation.Slides(slideIndex)
                    For shapeIndex = 1 To slide.Shapes.Count
                        shape = slide.Shapes(shapeIndex)
                        objGraph = False
                        Select Case shape.Type
                            Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                                ' HasSmartArt distinguishes a filled content placeholder from an
                                ' empty one.
                                If shape.HasSmartArt = True Then
                                    objGraph = True
                                End If
                            Case Microsoft.Office.Core.MsoShapeType.msoSmartArt
                                objGraph = True
                        End Select

                        If myTag.CheckTag(shape, "") = False Then
                            bTag = True
                        Else
                            bTag = False
                        End If
                        inCounter = shapeIndex
                        If objGraph = True Then
                            count = count + 1
                            bResult.Add(New GraphResult(slideIndex, shapeIndex, bTag, inCounter))
                        End If
                    Next
                Next
            Else
                ' Only the chosen slide is scanned, and the results carry SlideNumber as passed.
                For shapeIndex = 1 To presentation.Slides(SlideNumber).Shapes.Count
                    shape = presentation.Slides(SlideNumber).Shapes(shapeIndex)
                    objGraph = False
                    Select Case shape.Type
                        Case Microsoft.Office.Core.MsoShapeType.msoPlaceholder
                            If shape.HasSmartArt = True Then
                                objGraph = True
                            End If
                        Case Microsoft.Office.Core.MsoShapeType.msoSmartArt
                            objGraph = True
                    End Select

                    If myTag.CheckTag(shape, "") = False Then
                        bTag = True
                    Else
                        bTag = False
                    End If
                    inCounter = shapeIndex


                    If objGraph = True Then
                        bResult.Add(New GraphResult(SlideNumber, shapeIndex, bTag, inCounter))
                    End If
                Next
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetSmartArtCount", "oList")
            Return bResult
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetSmartArtCount")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la fonction GetSmartArtCount", ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_GetGraphCount_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "GetSmartArtCount")
            Throw newEx
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the paragraph count of the text in shape iShape on slide iSlide. It adds one when
    ''' the last paragraph ends with a carriage return, so a trailing empty line is counted too.
    ''' </summary>
    Public Function CountParagraphs(ByVal presentation As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal iSlide As Integer, ByVal iShape As Integer) As Integer
        Dim localStart As Integer = 0
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CountParagraphs")
        Try

            ' A shape with no text frame makes this access fail, and that error is wrapped with
            ' Common_CountParagraphs_Error.
            localStart = presentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs().Count
            ' For example, with 2 paragraphs and the second ending in vbCr, the method returns 3.
            If presentation.Slides(iSlide).Shapes(iShape).TextFrame.TextRange.Paragraphs(localStart).Text.EndsWith(vbCr) Then
                localStart += 1
            End If
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CountParagraphs", "Retour : " & localStart)
            Return localStart
        Catch wEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CountParagraphs")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du GetTextPosition_2 de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.Common_CountParagraphs_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType().ToString, "CountParagraphs")
            Throw newEx
        End Try
    End Function

    ''' <summary>
    ''' Joins a base URL or path with any number of parts, using "\" for file URIs and "/"
    ''' otherwise. For a base ending in "/" and parts "b" and "/c", the result is the base without
    ''' its slash followed by "/b/c".
    ''' </summary>
    Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths() As String) As String
        Dim sDelimeter As Char = "/"c
        Dim sUrl As String = sBaseUrl

        ' Trailing "/" then "\" are removed from the working copy so exactly one delimiter is
        ' placed before the first part.
        sUrl = sUrl.TrimEnd("/"c).TrimEnd("\"c)
        ' The scheme is read from the untrimmed base, which must be an absolute URI; otherwise the
        ' Uri constructor throws and the exception leaves this method.
        Dim uri As New System.Uri(sBaseUrl)
        If uri.Scheme = System.Uri.UriSchemeFile Then
            sDelimeter = "\"c
        End If

        For Each sItem As String In sPaths
            ' Only leading delimiters of each part are trimmed; trailing ones are kept. For file
            ' URIs a leading "/" on a part is not removed, since the delimiter there is "\".
            sUrl = String.Format("{0}{2}{1}", sUrl, sItem.TrimStart(sDelimeter), sDelimeter)
        Next
        Return sUrl
    End Function
    ''' <summary>
    ''' Returns String.Empty instead of throwing when startIndex or length fall outside text. For
    ''' example, safeSubstring("abc", 1, 5) gives "". A Nothing text still throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        Try
            Return text.Substring(startIndex, length)
        Catch ex As ArgumentOutOfRangeException
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Leaves PowerPoint's backstage (File) view by pressing its button through Microsoft Active
    ''' Accessibility. The button is pressed only when an item named by "Var_BackstageMode" is
    ''' present, and it is located by the name in "Var_BackstageButton".
    ''' </summary>
    Public Sub disableBackstageMode(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager)
        Dim dialogBox As New DialogBox
        Dim ui As New UIManager

        ' The main window is found by class "PPTFrameClass" and a caption built from the active
        ' window caption plus " - PowerPoint", so it depends on that title format.
        Dim taskmanagerWindow As IntPtr = dialogBox.findHwndWindow(My.Component.ApplicationManager.Application.ActiveWindow.Caption & " - PowerPoint", "PPTFrameClass")
        Dim sfbWindow As IntPtr = dialogBox.findHwndWindowEx(taskmanagerWindow, String.Empty, "FullpageUIHost")
        ' The chain goes main frame, then the full-page UI host, then its NetUIHWND child; only
        ' the last handle is compared with IntPtr.Zero.
        Dim identificationWindow As IntPtr = dialogBox.findHwndWindowEx(sfbWindow, String.Empty, "NetUIHWND")
        If identificationWindow <> IntPtr.Zero Then
            ' OBJID.CLIENT requests the client-area accessible object, which is the root of the
            ' item search below.
            Dim htmlWindowAccessibleObjects As Accessibility.IAccessible = ui.getAccessibleObjectFromWindow(identificationWindow, UIManager.OBJID.CLIENT)
            If Not htmlWindowAccessibleObjects Is Nothing Then
                ' The mode item is only used as a presence check: without it the backstage view is
                ' taken as not shown and nothing is pressed.
                If Not ui.FindAccessibleItem(resources.GetStringValue("Var_BackstageMode"), htmlWindowAccessibleObjects) Is Nothing Then
                    Dim button As Accessibility.IAccessible = ui.FindAccessibleItem(resources.GetStringValue("Var_BackstageButton"), htmlWindowAccessibleObjects)
                    If Not button Is Nothing Then
                        Try
                            ' Child id 0 targets the button object itself; any failure of the
                            ' default action is ignored, leaving the view as it is.
                            button.accDoDefaultAction(0)
                        Catch ex As Exception
                        End Try

                    End If
                End If
            End If

        End If
    End Sub
End Class
End Namespace
