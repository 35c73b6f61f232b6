' Checks, before a test runs, that Access and the working database are in the expected state. It
' returns the first ReadyState that is not Ok so the caller can stop. Each step calls a helper on
' My.Component.PreTest and closes the trace before returning a failing state. The field check near
' the end compares the clients table with initFieldTable, which InitComplete fills, so
' InitComplete must have run first. Only when every step is Ok does control reach the base
' PreTest.
Imports VB = Microsoft.VisualBasic

Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Partial Friend Class AU1x8501
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyClass.[GetType]().ToString(), "PreTest")

        Try

            Dim returnValue As AssignedUnit.ReadyState
            ' CommonTasks runs first, and its state decides whether any of the specific checks
            ' below are attempted at all.
            returnValue = My.Component.PreTest.CommonTasks()

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            '-- Affichage de l'application sur l'ecran principale
            '-- Sort du mode plein ecran si active, deplace l'application sur l'ecran principal
            '-- Positionne l'interface sur la TAB utiisateur
            '-------------------------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '-------------------------------------------------------------------------------
            '-- Si le fichier de travail n'est pas ouvert, le remettre au premier plan
            '-------------------------------------------------------------------------------
            returnValue = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)

            ' IsDatabaseOpened gets the path stored under the key File_DestinationName_1, the same
            ' key Init uses to open the copied file, so the check targets the working copy and not
            ' the source file.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            'Verifie que la table clients existent
            '-------------------------------------------------------------------------------
            returnValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)

            ' The table name is read from the resources rather than written here, so this check,
            ' the ones below and the comparisons in Test all use the same name.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            '-- Verifie que l'interface utilisateur est correctement affichee et qu' aucune fenetre modale n'est ouverte
            '-- Ferme les fenetres vides ouvertes par erreur
            '-------------------------------------------------------------------------------
            returnValue = My.Component.PreTest.IsInEditMode(False)

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            'Vérfie que les PROPRIETES de la table Client soit accessible
            '-------------------------------------------------------------------------------
            returnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            '-------------------------------------------------------------------------------
            'Vérfie que le modèle soit accessible
            '-------------------------------------------------------------------------------
            returnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acForm)

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If


            ' FieldTableOK receives the field list captured in InitComplete; if InitComplete never
            ' ran, this is still the empty list created with the field.
            returnValue = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), initFieldTable)

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            ' FinalTasks is reached only after every earlier check returned Ok.
            returnValue = My.Component.PreTest.FinalTasks()

            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            ' An exception already of the component's own type is rethrown unchanged so its error
            ' number is kept; the trace is closed here because the normal exit below is skipped.
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the pre-test code from enuExceptionNumber and
            ' logged before being thrown, so callers see it as a WindowsApplicationException with
            ' the original as its inner exception.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.[GetType]().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8501_pretest_error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
            Throw myException
        End Try

        TraceHelp.FinTrace(MyClass.[GetType]().ToString(), "PreTest")
        ' Reached only when every check was Ok; the final state is whatever the base
        ' implementation returns.
        Return MyBase.PreTest()
    End Function
End Class
