' Grades the learner's Access report. It checks that a report on the clients table is the current
' object, that its detail section shows the table's fields as text boxes, and that its page header
' labels repeat those field names. The outcome is written to result: Score is set to 100 with the
' well-done message only when every check passes, and each failed check just sets a feedback
' message. The returned ReadyState is Ok on every path that does not throw, so the grade lives in
' result. The expected field list is initFieldTable, filled in InitComplete.
Imports TelbeFen.Common.Exceptions
Imports System.Diagnostics

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Partial Friend Class AU1x8501
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel
    ''' <summary>Test de la classe instanciée.</summary>
    ''' <param name="result">Passé par référence et lu uniquement lorsque la création de la nouvelle boite est en cours.
    ''' Elle retourne dans une string, l'identifiant de la nouvelle boite créée.</param>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim rapport As Microsoft.Office.Interop.Access.Report
        Dim listObjectTable = New Tools.MyListOfString
        Dim listObjectReport = New Tools.MyListOfString


        ' result is ByRef and is replaced here, so anything the caller passed in is discarded;
        ' Score is assigned only on full success further down.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "Test")

        Try

            ' Access's Reports collection holds only open reports, so a count of zero means no
            ' report is open. This guard and the next two give the same SRF feedback.
            If My.Component.ApplicationManager.Application.Reports.Count = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_SRF")

                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' le rapport est-il selectionné
            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acReport Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' est-ce le bon rapport ?
            If My.Component.ApplicationManager.Application.CurrentObjectName.ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower Or My.Component.ApplicationManager.Application.CurrentObjectName.ToLower = My.Component.Resources.AuResources.GetStringValue("var_defaultReport_Name").ToLower Then

                ' The current object name matched, ignoring case, either the clients table name or
                ' the default report name, so the open report is fetched from Reports by that
                ' name.
                rapport = My.Component.ApplicationManager.Application.Reports.Item(My.Component.ApplicationManager.Application.CurrentObjectName)

                ' verifie que la source soit bien la table Clients
                If rapport.RecordSource.ToLower = My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name").ToLower = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_A")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Collects, in control order, the names of the detail section's text boxes,
                ' skipping any whose name starts with the default text-box prefix from resources;
                ' other control types are ignored. With text boxes Nom, Ville and one named with
                ' that prefix, the list becomes Nom, Ville.
                For i As Integer = 0 To rapport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Count - 1
                    If TypeOf rapport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i) Is Microsoft.Office.Interop.Access.TextBox Then
                        If Not CType(rapport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i), Microsoft.Office.Interop.Access.TextBox).Name.ToLower.StartsWith(My.Component.Resources.AuResources.GetStringValue("var_defaultTextBox_Name").ToLower) Then
                            listObjectTable.Add(CType(rapport.Section(Microsoft.Office.Interop.Access.AcSection.acDetail).Controls.Item(i), Microsoft.Office.Interop.Access.TextBox).Name)
                        End If
                    End If
                Next

                ' MyListOfString.Equals decides whether the collected names match the table's
                ' fields; a mismatch gives feedback B and stops the grading.
                If Me.initFieldTable.Equals(listObjectTable) = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_B")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Page header labels are compared by Caption, not by Name, against the same field
                ' list, so the headings must read like the field names as that Equals defines a
                ' match.
                For i As Integer = 0 To rapport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Count - 1
                    If TypeOf rapport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(i) Is Microsoft.Office.Interop.Access.Label Then
                        listObjectReport.Add(CType(rapport.Section(Microsoft.Office.Interop.Access.AcSection.acPageHeader).Controls.Item(i), Microsoft.Office.Interop.Access.Label).Caption)
                    End If
                Next

                If Me.initFieldTable.Equals(listObjectReport) = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_C")
                    Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The only path that assigns a score.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone

            Else
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch ex As WindowsApplicationException
            ' A component exception keeps its own error number; the trace is closed because the
            ' normal exit is skipped.
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' Other exceptions are wrapped with the test error code and logged before being
            ' thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyClass.[GetType]().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_test_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test")
            Throw myException
        End Try

        ' Reached only after the success branch; unlike PreTest and TestComplete, this returns Ok
        ' directly instead of deferring to the base method.
        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

End Class
