' Factory through which the plugin host obtains an assigned unit. CreateAssignedUnit builds an
' _AUModel on every call and returns it typed as the base Manager. Dispose, Init and PreInit add
' nothing and hand straight on to the base Factory. Each entry point carries a marker attribute
' from the plugin base. Creation is bracketed by DebutTrace and FinTrace, and FinTrace is called
' on the success path and on both error paths, so the trace stays paired.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits
Namespace Global.TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
    Public Class AuFcty
        Inherits TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Factory

        <TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.DisposeAttribute()>
        Protected Overrides Sub Dispose()
            MyBase.Dispose(True)
        End Sub

        <TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.CreateAssignedUnitAttribute()>
        Public Overrides Function CreateAssignedUnit() As TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager

            Dim oManager As AssignedUnits.AssignedUnitModel ' Le modèle choisi

            ' On balance un trace pour savoir où un est !
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "CreateAssignedUnit")

            ' A WindowsApplicationException passes through unchanged once the trace is closed. Any
            ' other exception is wrapped in one that carries a French message naming this class,
            ' logged with Trace.TraceError and thrown, so construction errors reach callers as
            ' WindowsApplicationException.
            Try
                ' Pour un assigned unit de type modèle classique
                ' cas de l'assigned unit 226
                oManager = New AssignedUnits._AUModel()

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CreateAssignedUnit")
                Throw
            Catch ex As Exception
                Dim newEx As TelbeFen.Common.Exceptions.WindowsApplicationException = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de préinitialisation de la classe : " & Me.GetType().ToString(), ex)
                System.Diagnostics.Trace.TraceError("Error : " & newEx.ToString)
                TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CreateAssignedUnit")
                Throw newEx
            End Try

            ' Reached only when construction succeeded, so FinTrace runs once per call whichever
            ' path is taken.
            TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "CreateAssignedUnit")
            Return CType(oManager, TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.Manager)

        End Function

        <TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.InitializeAttribute()>
        Public Overrides Sub Init()
            MyBase.Init()
        End Sub

        <TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit.PreInitializeAttribute()>
        Public Overrides Sub PreInit()
            MyBase.PreInit()
        End Sub

    End Class

End Namespace
