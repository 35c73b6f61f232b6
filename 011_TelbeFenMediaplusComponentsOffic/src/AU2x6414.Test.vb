Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Partial Friend Class AU2x6414
    Inherits AssignedUnitModel

#Region "Methods"

    ''' <summary>
    ''' Scoring works like this: no organization chart from the expected template gives 0 with
    ''' response A. More than 9 group items gives 0 with B, exactly 9 gives 0 with C, and fewer than
    ''' 9 gives 100. For example, 8 items score 100, 9 give C and 10 give B. Every scoring path
    ''' returns Ok.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' Variables propres à la méthode Test
        Dim myShapeState As New Tag.ShapeState()
        Dim myTag As New Tag()

        'Ajouter traceur debut de Test
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' result is replaced before any check, so an exception leaves the caller with a fresh
        ' Result and no scoring message.
        result = New Interfaces.AssignedUnit.Result()

        Try

            'Récupère et valorise l'Index de la shape
            myShapeState = myTag.CheckPresentationShape(myPresentation, 3, "JALRALOR2", True)

            'Test si l'utilisateur à mit un organigramme
            If Not IsOrganigram() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                'Ajouter traceur fin de Test
                Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' GroupItems.Count is read from the tagged shape on slide 3. It is read again in
                ' the ElseIf branch.
                If myPresentation.Slides(3).Shapes(myShapeState.ShapeIndex).GroupItems.Count > 9 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    'Ajouter traceur fin de Test
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                ElseIf myPresentation.Slides(3).Shapes(myShapeState.ShapeIndex).GroupItems.Count = 9 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    'Ajouter traceur fin de Test
                    Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As WindowsApplicationException

            'Ajouter traceur fin de Test
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch ex As Exception

            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                                               Me.GetType().ToString, ex)
            ' Valorisation du numéro de l'erreur
            myException.ErrorNumber = enuExceptionNumber.AU2x6414_Test_Error
            'Trace de l'execption
            Trace.TraceError("Error : " & myException.ToString)

            'Ajouter traceur fin de Test
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")

            'Génère une nouvelle exception
            Throw myException

        Finally

            myShapeState = Nothing
            myTag = Nothing

        End Try

        'Ajouter traceur fin de Test
        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

End Class
