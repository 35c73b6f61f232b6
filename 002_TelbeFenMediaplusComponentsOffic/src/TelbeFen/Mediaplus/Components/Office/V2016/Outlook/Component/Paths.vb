' Builds this component's folder paths on top of the base paths. The working folder sits under the
' personal folder. The template folder comes from the registry's template path, with the templates
' folder name added only when that path does not already contain it.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
    Public Class Paths
        Inherits Client.Plugin.Base.V1.Component.Paths
        Private Shared templateRegistry As New AssignedUnits.Tools.Registry()

        Public ReadOnly Property Workingfolder() As String
            Get
                Return IO.Path.Combine(PersonalFolder, AssignedUnits.My.Component.Resources.AuResources.GetStringValue("JalralorExercise_Folder"))
            End Get
        End Property
        Public ReadOnly Property TemplateFolder() As String
            Get
                ' The check is a case-insensitive substring match anywhere in the path, not only
                ' on the last segment. So if the registry path already holds the templates name in
                ' any position, it is returned unchanged instead of getting the name appended a
                ' second time.
                If templateRegistry.TemplatePath().ToLower().IndexOf(AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Templates_Folder").ToLower) = -1 Then
                    Return IO.Path.Combine(templateRegistry.TemplatePath(), AssignedUnits.My.Component.Resources.AuResources.GetStringValue("Templates_Folder"))
                Else
                    Return templateRegistry.TemplatePath()
                End If
            End Get
        End Property
    End Class

End Namespace
