' Sets up the Excel session at the end of a question's Init: new files default to the user's "Mes
' documents" folder, Office ScreenTips are turned off through the user's Office 15.0 registry
' settings, and comment indicators are hidden. FinalTasks reads ApplicationManager.Application, so
' the Excel application must already exist when it is called.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Namespace My.Component

    Friend NotInheritable Class Init

#Region "Enums"

        Private Enum enuExceptionNumber
            Init_FinalTasks_Error = 64510096
        End Enum

#End Region

        ''' <summary>
        ''' Tâches de finalisation de l'Init de la question
        ''' </summary>
        Friend Shared Sub FinalTasks(ByVal workingFolder As String)
            ' Declared outside the Try so that the Finally block can reach it.
            Dim keyE As Microsoft.Win32.RegistryKey = Nothing

            TraceHelp.DebutTrace(GetType(Init).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)

            Try
                ' If no Excel application has been created yet, this throws, and the general Catch
                ' below wraps the error.
                ApplicationManager.Application.DefaultFilePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

                'Désactive l'affichage des info-bulles (ScreenTips) si la préférence existe
                keyE = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Common\Toolbars", True)
                ' If the key is absent, the user has no Office 15 toolbar settings and this step
                ' is skipped without error.
                If keyE IsNot Nothing Then
                    ' Only a ScreenTipScheme value that already exists is overwritten; a missing
                    ' value is not created.
                    If keyE.GetValue("ScreenTipScheme") IsNot Nothing Then
                        keyE.SetValue("ScreenTipScheme", 0, Microsoft.Win32.RegistryValueKind.DWord)
                    End If
                    keyE.Close()
                End If

                'Désactive la prévisualisation des commentaires au survol
                ApplicationManager.Application.DisplayCommentIndicator = Microsoft.Office.Interop.Excel.XlCommentDisplayMode.xlNoIndicator

                TraceHelp.FinTrace(GetType(Init).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Catch ex As WindowsApplicationException
                ' A WindowsApplicationException is rethrown unchanged, which keeps its own error
                ' number; only the trace is closed here.
                TraceHelp.FinTrace(GetType(Init).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Throw
            Catch ex As Exception
                ' Every other failure is wrapped with the Init_FinalTasks_Error number and logged
                ' before it is rethrown.
                Dim exCode As WindowsApplicationException = New WindowsApplicationException(
                    "Une erreur est survenue durant l'appel de finalisation de l'init de la question", ex)
                exCode.ErrorNumber = enuExceptionNumber.Init_FinalTasks_Error
                Trace.TraceError("Error : " & exCode.ToString)
                TraceHelp.FinTrace(GetType(Init).Name, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Throw exCode
            Finally
                keyE = Nothing
            End Try
        End Sub

    End Class

End Namespace
