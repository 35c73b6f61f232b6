Partial Friend Class AU3x8610

    ''' <summary>
    ''' L'image de l'exercice (la première forme de type image) doit toujours être dans le
    ''' document : elle est rendue dans picture, sous laquelle Test attend la légende. Sans image,
    ''' avertissement et l'utilisateur reprend l'exercice.
    ''' </summary>
    Private Function isPreTest610Ok(ByVal document As Document, ByRef picture As Shape) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "isPreTest610Ok")
        Try
            ' Reset first so the ByRef argument never keeps a shape from an earlier call. It stays
            ' Nothing when no picture is found.
            picture = Nothing
            ' Only floating shapes are scanned; an inline picture does not satisfy this check.
            For Each oShape As Shape In document.Shapes
                ' Exit For keeps the first match. With shapes text box, picture, picture, the
                ' second item of the collection is returned and the third is ignored.
                If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                    picture = oShape
                    Exit For
                End If
            Next

            ' Only the absence of a picture fails here. Its position, size or format are not
            ' checked.
            If picture Is Nothing Then
                Dim message As New V1.Forms.MessageBoxContent
                message.Message = Resources.GetStringValue("General_Message_D")
                message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Warning
                TraceHelp.FinTrace(Me.GetType().ToString(), "isPreTest610Ok", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            TraceHelp.FinTrace(Me.GetType().ToString(), "isPreTest610Ok", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isPreTest610Ok")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 610", Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_isPreTest610Ok_Error
            Trace.TraceError("Error : " & lioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isPreTest610Ok")
            Throw lioEx
        End Try
    End Function

    ''' <summary>
    ''' Relève ce que l'utilisateur a ajouté pour légender l'image : les formes qui portent du
    ''' texte (zone de texte de légende, hors l'image) et les champs de numérotation (SEQ) du
    ''' document.
    ''' </summary>
    Private Sub AnalyseShapes(ByVal document As Document, ByRef oShapes As List(Of Shape), ByRef oFieldList As List(Of Field))
        TraceHelp.DebutTrace(Me.GetType().ToString(), "AnalyseShapes")
        Try
            ' Both lists are created anew on every call, so whatever the caller passed is
            ' replaced, not appended to. When nothing matches, the caller gets empty lists rather
            ' than Nothing.
            oShapes = New List(Of Shape)
            oFieldList = New List(Of Field)

            For Each oShape As Shape In document.Shapes
                ' AndAlso ensures pictures are skipped before their TextFrame is read. A text box
                ' holding a caption is kept, while an empty text box and the picture itself are
                ' not.
                If oShape.Type <> Microsoft.Office.Core.MsoShapeType.msoPicture AndAlso oShape.TextFrame.HasText Then
                    oShapes.Add(oShape)
                End If
            Next

            For Each oField As Field In document.Fields
                ' Only SEQ fields are kept, the numbering fields Word inserts for captions. A
                ' document with one captioned figure and a page-number field yields a list of one.
                If oField.Type = WdFieldType.wdFieldSequence Then
                    oFieldList.Add(oField)
                End If
            Next
        Catch ExternalException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "AnalyseShapes")
            Throw
        Catch Exception As System.Exception
            Dim lioEx As New WindowsApplicationException("Une erreur est survenue durant l'analyse des formes du point 610", Exception)
            lioEx.ErrorNumber = AU3x8610.enuExceptionNumber.AU3x8610_AnalyseShapes_Error
            Trace.TraceError("Error : " & lioEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "AnalyseShapes")
            Throw lioEx
        End Try
        ' Reached only on success. The handlers trace before throwing, so the exit is traced once
        ' either way.
        TraceHelp.FinTrace(Me.GetType().ToString(), "AnalyseShapes")
    End Sub

End Class
