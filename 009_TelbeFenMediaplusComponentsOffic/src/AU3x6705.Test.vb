' Grades the envelope the user built in the Word document. Test reads document.Envelope and asks
' GetAddressState whether the delivery and return addresses can be read. It then runs checks in a
' fixed order and stops at the first failure, setting score 0 and that check's message key. The
' order is: missing address (A), unreadable address (E), wrong delivery text (B), wrong or missing
' return address (C), Word's user address equal to the expected sender (D), and wrong envelope
' size (F). Passing all of them gives score 100. Any exception other than
' WindowsApplicationException is wrapped with this class's test error number.
Imports Microsoft.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools.TraceHelp

Partial Class AU3x6705 : Inherits AssignedUnitModel

    ''' <summary>
    ''' Result of probing one envelope address: MISSING for the one recognised COM error code,
    ''' INCORRECT for any other COM error, and EXISTING when the property could be read.
    ''' </summary>
    Private enum enuEnvelopeAddressState
        MISSING
        INCORRECT
        EXISTING
    End enum

#Region "Redefinition de propriétés"

    'Document de travail
    Private document As Interop.Word.Document = Nothing

#End Region

    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        '    - Cette méthode est obligatoirement redéﬁne
        '    - C'est ici que figurent tous vos tests, si aucune réponse n’est apportée, 
        '       on signale à l’utilisateur qu’il y a quelque chose qui ne va pas et 
        '       on lui propose de relire la consigne.
        '    - À noter : Il ne faut tester qu’une seule chose à la fois ainsi en cas d’erreur vous êtes sûr que 
        '       cela concerne le test en cours."

        Dim envelope As Interop.Word.Envelope = Nothing
        Dim address As String = String.Empty
        ' Word stores paragraph breaks in Range.Text as carriage returns, so the expected address
        ' joins its lines with character 13.
        Dim char13 As Char = Convert.ToChar(13)
        Dim AddressState As enuEnvelopeAddressState
        Dim ReturnAddressState As enuEnvelopeAddressState

        DebutTrace(Me.GetType.ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            envelope = document.Envelope

            ' Both addresses are probed before any check, so an unreadable return address is
            ' reported as E even when the delivery address is fine.
            AddressState = GetAddressState(envelope, False)
            ReturnAddressState = GetAddressState(envelope, True)

            If AddressState = enuEnvelopeAddressState.MISSING Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If AddressState = enuEnvelopeAddressState.INCORRECT Or _
                ReturnAddressState = enuEnvelopeAddressState.INCORRECT Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The resource string is converted to Boolean by VB's implicit conversion, and when
            ' true an empty paragraph is expected before the town. For example, name "N", street
            ' "S" and town "T" give N, CR, S, CR, CR, T with the flag set, and N, CR, S, CR, T
            ' without it.
            If Resources.GetStringValue("Var_EnvelopeEmptyLine") Then
                address = Resources.GetStringValue("Var_EnvelopeName") & _
                  char13 & _
                  Resources.GetStringValue("Var_EnvelopeAddress") & _
                  char13 & _
                  char13 & _
                  Resources.GetStringValue("Var_EnvelopeTown")
            Else
                address = Resources.GetStringValue("Var_EnvelopeName") & _
                  char13 & _
                  Resources.GetStringValue("Var_EnvelopeAddress") & _
                  char13 & _
                  Resources.GetStringValue("Var_EnvelopeTown")
            End If

            ' The comparison ignores case by lowering both sides, but spaces and paragraph breaks
            ' must match exactly.
            If envelope.Address.Text Is Nothing OrElse envelope.Address.Text.ToLower() <> address.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This check is only reached once the delivery address is right. A MISSING return
            ' address also fails here with C.
            If ReturnAddressState = enuEnvelopeAddressState.MISSING OrElse _
               envelope.ReturnAddress.Text Is Nothing OrElse envelope.ReturnAddress.Text.ToLower() <> Resources.GetStringValue("Var_EnvelopeUser").ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' This reads Word's own user address setting, not the envelope. It fails when that
            ' setting already equals the expected sender text.
            If My.Component.ApplicationManager.Application.UserAddress.ToLower() = Resources.GetStringValue("Var_EnvelopeUser").ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' InitComplete sets DefaultSize from Var_DefaultEnvelopeSize beforehand, so this check
            ' tells the user's choice apart only when the two resource values differ.
            If envelope.DefaultSize <> Resources.GetStringValue("Var_EnvelopeSize") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Si toutes les réponses sont vrais alors : 
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exWindowsException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wrappedException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wrappedException.ErrorNumber = enuExceptionNumber.AU3x6705_Test_Error
            Trace.TraceError("Error : " & wrappedException.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw wrappedException

        Finally
            ' Runs on every exit, whether success or exception, so the document field is empty
            ' after each Test call and must be set again before another.
            document = Nothing
            envelope = Nothing
        End Try

        ' on sort de la fonction Test d'un coup
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Reading Envelope.Address or ReturnAddress raises a COMException when Word cannot supply it.
    ''' The range itself is never used; only whether the read succeeded decides the result.
    ''' </summary>
    Private Function GetAddressState(ByVal envelope As Interop.Word.Envelope, ByVal isReturnAddress As Boolean) As enuEnvelopeAddressState
        Dim address As Interop.Word.Range = Nothing

        DebutTrace(Me.GetType.ToString, "GetAddressState")

        Try
            If isReturnAddress Then
                address = envelope.ReturnAddress
            Else
                address = envelope.Address
            End If

            FinTrace(Me.GetType.ToString, "GetAddressState")
            Return enuEnvelopeAddressState.EXISTING

        Catch exCom As Runtime.InteropServices.COMException
            ' Only this specific COM error code means the address is absent; any other COM failure
            ' counts as INCORRECT. Exceptions that are not COM exceptions are not caught here and
            ' reach Test's handlers.
            If exCom.ErrorCode = -2146822436 Then
                FinTrace(Me.GetType.ToString, "GetAddressState")
                Return enuEnvelopeAddressState.MISSING
            End If
            FinTrace(Me.GetType.ToString, "GetAddressState")
            Return enuEnvelopeAddressState.INCORRECT
        End Try

    End Function

End Class
