Partial Friend Class AU3x8913

    ''' <summary>
    ''' Signet s01 : un seul contrôle (contenu riche ou formulaire), dont le type est retenu pour
    ''' les signets s02 et s03.
    ''' </summary>
    Private Function isSignetS1Ok(ByVal document As Microsoft.Office.Interop.Word.Document, ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        Return isSignetOk(document, result, "s01", "Html_Response_A", "Html_Response_B", enuExceptionNumber.AU3x8913_isSignetS1Ok_Error)
    End Function

    ''' <summary>Signet s02 : un seul contrôle, du même type que celui du signet s01.</summary>
    Private Function isSignetS2Ok(ByVal document As Microsoft.Office.Interop.Word.Document, ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        Return isSignetOk(document, result, "s02", "Html_Response_C", "Html_Response_D", enuExceptionNumber.AU3x8913_isSignetS2Ok_Error)
    End Function

    ''' <summary>Signet s03 : un seul contrôle, du même type que celui du signet s01.</summary>
    Private Function isSignetS3Ok(ByVal document As Microsoft.Office.Interop.Word.Document, ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean
        Return isSignetOk(document, result, "s03", "Html_Response_E", "Html_Response_F", enuExceptionNumber.AU3x8913_isSignetS3Ok_Error)
    End Function

    ''' <summary>
    ''' Contrôle d'un signet : ControlInRangeOk sur sa plage ; s01 fixe le type de contrôle
    ''' attendu, un autre type dans s02 ou s03 donne Html_Response_G.
    ''' </summary>
    Private Function isSignetOk(ByVal document As Microsoft.Office.Interop.Word.Document, ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByVal bookmarkName As String, ByVal messageNoControl As String, ByVal messageTooManyControl As String, ByVal errorNumber As enuExceptionNumber) As Boolean
        Dim MethodName As String = "isSignetOk " & bookmarkName
        TraceHelp.DebutTrace(Me.GetType.ToString, MethodName)
        Try
            Dim rangeType As String = String.Empty
            If Not ControlInRangeOk(result, document.Bookmarks(bookmarkName).Range, Resources.GetStringValue(messageNoControl), Resources.GetStringValue(messageTooManyControl), rangeType) Then
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "False")
                Return False
            End If

            If bookmarkName = "s01" Then
                typeControl = rangeType
            ElseIf rangeType <> typeControl Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "Html_Response_G")
                Return False
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, MethodName, "True")
            Return True

        Catch ex2 As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
            Throw
        Catch ex As Exception
            Dim oException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'analyse du signet " & bookmarkName, ex)
            oException.ErrorNumber = errorNumber
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, MethodName)
            Throw oException
        End Try
    End Function

End Class
