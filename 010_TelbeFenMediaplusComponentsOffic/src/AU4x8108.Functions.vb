Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.My
Imports Microsoft.Office.Interop.Excel


Partial Friend Class AU4x8108
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Retrieve the workbook object 
    ''' </summary>
    ''' <param name="resources">resource Object</param>
    ''' <param name="workbook"> workbook object parameter</param>
    ''' <param name="workBookName"> name of the workbook to retrieve</param>
    ''' <returns>a readyState</returns>
    Public Function GetWorkBook108(resources As Client.Plugin.Base.V1.ResourceManager, ByRef workbook As Workbook, ByVal workBookName As String) As ReadyState
        ' Returns OK with workbook set to the open workbook whose Name equals workBookName, or
        ' ShowDialogAndStartAgain with a warning when none matches.
        Dim messageBox As New MessageBoxContent
        Tools.TraceHelp.DebutTrace(Me.[GetType]().ToString(), "GetWorkBook108")
        Try
            'retrieve the differents attributes the old fashion way
            For Each workbook In My.Component.ApplicationManager.Application.Workbooks
                ' The ByRef parameter is the loop variable, so after Exit For the caller holds
                ' the match. Each non-match is reset to Nothing, so a full pass without a
                ' match ends with Nothing.
                If workbook.Name = workBookName Then
                    Exit For
                End If
                ' With no open workbooks the loop body never runs and workbook keeps the value
                ' the caller passed in; PreTest passes Nothing.
                workbook = Nothing
            Next


            'check step6: (in trainer mode, stopping the process)
            'the classeur has not been renamed or has been closed or hidden.
            If workbook Is Nothing Then
                'show message to hide other Office application, only if formation application is not activated
                messageBox.Message = resources.GetStringValue("General_Message_C")
                messageBox.Title = resources.GetStringValue("MessageBox_Title_Warning")
                messageBox.Buttons = MessageBoxButtons.OK
                messageBox.Icon = MessageBoxIcon.Exclamation

                'stop the traitment
                Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetWorkBook108", "ShowDialogAndStartAgain")
                ' PreTest returns this state unchanged, so the message shown to the learner
                ' comes from here.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetWorkBook108")
            Throw
        Catch ex As Exception
            Dim insException As New WindowsApplicationException("Une erreur est survenue durant la récupération de la référence au classeur de travail de l'AU en cours" & Me.[GetType]().ToString(), ex)
            insException.ErrorNumber = CInt(enuExceptionNumber.AU4x8108_GetWorkBook108_Error)
            Trace.TraceError("Error : " & insException.ToString())
            Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetWorkBook108")
            Throw insException
        End Try

        Tools.TraceHelp.FinTrace(Me.[GetType]().ToString(), "GetWorkBook108", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
End Class
