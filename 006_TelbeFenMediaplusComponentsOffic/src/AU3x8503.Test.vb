Partial Friend Class AU3x8503

    ''' <summary>
    ''' La ligne saisie doit avoir été insérée, et non écrite à la place de la ligne existante :
    ''' la ligne qui était sous le point d'insertion est devenue la troisième et garde son texte.
    ''' </summary>
    Private Function IsInsertionOK(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsInsertionOK")
        Try
            For Each cell As Microsoft.Office.Interop.Word.Cell In document.Tables.Item(1).Rows(3).Cells
                ' Range.Text se termine par la marque de fin de cellule (Chr(13) & Chr(7)).
                If cell.Range.Text.Length > 2 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsInsertionOK", "True")
                    Return True
                End If
            Next

            TraceHelp.FinTrace(Me.GetType.ToString, "IsInsertionOK", "False")
            Return False
        Catch cwe As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsInsertionOK")
            Throw
        Catch ex As Exception
            Dim cwe As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsInsertionOK du point : " & Me.GetType.ToString, ex)
            cwe.ErrorNumber = enuExceptionNumber.AU3x8503_IsInsertionOK_Error
            Trace.TraceError("Error : " & cwe.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsInsertionOK")
            Throw cwe
        End Try
    End Function

End Class
