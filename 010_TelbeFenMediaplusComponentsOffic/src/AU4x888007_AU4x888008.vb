#Region "AU4x888007 : Comparer les feuilles 'classeur' et 'modifs'"
''' <summary>
''' 	Visio en HTML
''' </summary>
Friend Class AU4x888007
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.AssignedUnitModel

#Region " Custom "
    ''' <summary>
    ''' Error codes stored in ErrorNumber when a lifecycle phase fails with an exception that is not
    ''' already a WindowsApplicationException. Each phase has its own value, so a logged number
    ''' tells which step of this unit failed. The values differ from those of AU4x888008, so keep
    ''' every code distinct when adding phases.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888007_preinit_error = 64510656
        AU4x888007_init_error = 64510657
        AU4x888007_initcomplete_error = 64510658
        AU4x888007_pretest_error = 64510660
        AU4x888007_test_error = 64510661
        AU4x888007_testcomplete_error = 64510663
    End Enum
#End Region

#Region "AssignedUnitModel Implémentation "
    ''' <summary>
    ''' Constant for this unit, so the HTML kind is reported the same way whatever phase the unit is
    ''' in.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As EnuAuType
        Get
            Return EnuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' First phase of the sequence: it checks that the HTML page exists and then creates the
    ''' container that Init, Test and TestComplete use in turn. If the existence check returns any
    ''' state other than Ok, that state goes back to the caller unchanged and no container is
    ''' created.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Used only to build the page URL. The Finally block clears it on every exit, including
        ' the early Return and both rethrows.
        Dim oCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' vérifie l'existence du fichier html
            oResult = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            ' A non-Ok state leaves before InitHtmlContainer runs. The closing trace is written
            ' here because the FinTrace after the Try block is never reached on this path.
            If oResult.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            'Créer le conteneur de l'animation 
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch appExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown as is, so an
            ' error number set further down keeps its value. Only the closing trace is written
            ' here, with no TraceError.
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)

            ' Any other exception is wrapped with the original kept as the inner exception. It
            ' gets the PreInit code so the TraceError line names the failing phase.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_preinit_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            ' Every exit path writes its own FinTrace, so each DebutTrace in the log has a
            ' matching end entry.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppExc
        Finally
            'libération des ressources
            oCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the file check was Ok and the container was created. The final state
        ' then comes from the base class.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Builds the same URL that PreInit checked: the base animated-units URI, then the
            ' Var_AnimComp_Reference and HtmlContainer_FileName resource values, joined by
            ' CombineUrl. Both expressions must stay identical, or the page loaded would not be
            ' the page whose existence was verified. This relies on HtmlContainer having been
            ' created by PreInit. Me.paths is the Paths property below, because Visual Basic names
            ' are not case-sensitive.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl( _
            Me.paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)

            ' Same wrapping as in PreInit, but tagged with the Init code.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_init_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppExc
        Finally
            'libération des ressources 
            oCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init state is returned only after SetContentPath succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Only traces entry and exit, then returns the base class state.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_initcomplete_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Only traces entry and exit, then hands the result to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_pretest_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Reads the outcome from the element named "flash" in the loaded page and turns it into a pass
    ''' or fail result. The outcome travels in the ByRef result, while the returned ready state only
    ''' says the phase completed.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The caller's variable is replaced with this new Result before the read. If the read
            ' throws, the caller still holds this object, with no score or message set here. The
            ' score is all or nothing: when the Bravo value converts to True, the score is 100;
            ' when it is False or Nothing, the score is 0. A value that CBool cannot convert
            ' raises an exception, which is wrapped with the test error code.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' Récupère la valeur de la variable 'Bravo' de la flash 
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            '' message 
            If result.Score = 0 Then
                ' The score can only be 0 or 100 at this point. So 0 gives this response message
                ' and the Else branch covers exactly 100, for example a returned "True" gives 100
                ' and the well-done message.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' The Test exits that end in an exception write FinTrace without the "Ok" marker.
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)

            ' Conversion failures and errors from InvokeMember arrive here and leave as a
            ' WindowsApplicationException carrying the test code.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_test_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsAppExc
        End Try

        ' Only the success path passes "Ok" to FinTrace, which sets it apart in the trace from the
        ' failure exits.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok is built directly instead of calling MyBase.Test, so the base class takes no part in
        ' the pass or fail decision.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                  TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Last phase: it closes the container opened in PreInit. This ends the sequence in which
    ''' PreInit creates the container, Init loads the page and Test reads from it.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888007_testcomplete_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base state is returned only when the close succeeded. A failure is raised instead
        ' and carries the testcomplete code.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Overloads hides the inherited Paths member with the same signature, and the value is kept in
    ''' pioPaths. PreInit and Init read BaseAnimatedAusUri through it, so it must be set before
    ''' PreInit runs.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
End Class
#End Region

#Region "AU4x888008 : Compléter un document 'Classeur'"
''' <summary>
''' 	Compléter un document Excel
''' </summary>
Friend Class AU4x888008
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.AssignedUnitModel

#Region " Custom "
    ''' <summary>
    ''' Per-phase codes placed in WindowsApplicationException.ErrorNumber. They are kept apart from
    ''' the AU4x888007 values so that a logged number points to this class.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x888008_preinit_error = 64510667
        AU4x888008_init_error = 64510669
        AU4x888008_initcomplete_error = 64510670
        AU4x888008_pretest_error = 64510671
        AU4x888008_test_error = 64510673
        AU4x888008_testcomplete_error = 64510674
    End Enum
#End Region

#Region "AssignedUnitModel Implémentation "
    ''' <summary>
    ''' Same constant kind as AU4x888007. The unit is handled as an HTML page for its whole
    ''' lifecycle.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As EnuAuType
        Get
            Return EnuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Checks that the page exists, then opens the container. A non-Ok check result is returned
    ''' unchanged and skips container creation, so later phases must not be run after such a state.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' vérifie l'existence du fichier html
            oResult = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")), Resources)

            If oResult.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' The Finally block still runs on this early return, so oCommon is cleared before
                ' the state leaves.
                Return oResult
            End If

            'Créer le conteneur de l'animation 
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch appExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrown without wrapping, so the error number chosen by the code that raised it is
            ' preserved.
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)

            ' Any other failure is converted, keeping the original as the inner exception, and
            ' logged once through TraceError before it propagates.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_preinit_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WindowsAppExc
        Finally
            'libération des ressources
            oCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after a successful check and container creation.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' This must produce the same URL as PreInit, which uses the same base URI and resource
            ' keys in the same order. Changing one without the other would load a page that was
            ' never checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl( _
            Me.paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_AnimComp_Reference"), Resources.GetStringValue("HtmlContainer_FileName")))

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)

            ' Tagged with the Init code, so a failing SetContentPath can be told apart in the log
            ' from a failing file check.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_init_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WindowsAppExc
        Finally
            'libération des ressources 
            oCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Returned only when the content path was set without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Traces the phase and returns the base class state with no work of its own.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_initcomplete_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Traces the phase and returns the base class state.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_pretest_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Asks the page for the "Bravo" variable of its "flash" element and maps it to a score of 100
    ''' or 0, with a matching message. The returned ready state is always Ok when no exception
    ''' occurs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The ByRef result is replaced before anything is read, so a Result passed in by the
            ' caller is not reused.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' Récupère la valeur de la variable 'Bravo' de la flash 
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            '' message 
            If result.Score = 0 Then
                ' With the score limited to 0 or 100, a 0 selects this message and every other
                ' case is 100. For example, a Bravo value of False leads here.
                result.Message = Resources.GetBaseStringValue("Html_Response_A_AnimComp")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone_AnimComp")
            End If

        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)

            ' A Bravo value that CBool rejects ends up here, wrapped with the test code.
            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_test_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WindowsAppExc
        End Try

        ' The "Ok" marker is written only when both the score and the message were set.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok is returned directly rather than calling MyBase.Test, so a failed exercise (score 0)
        ' still reports a completed phase.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState( _
                  TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Closes the container created in PreInit. This is why TestComplete must come after
            ' Test, which still reads from it.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch AppExc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' trace et import l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exc As Exception
            ' convertie en WindowsApplicationException 
            Dim WindowsAppExc As TelbeFen.Common.Exceptions.WindowsApplicationException = _
                New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)

            WindowsAppExc.ErrorNumber = enuExceptionNumber.AU4x888008_testcomplete_error
            Trace.TraceError("Error : " & WindowsAppExc.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WindowsAppExc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete state is returned only after the container was closed without an
        ' exception.
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Hides the inherited Paths member and is backed by pioPaths. It must hold a value before
    ''' PreInit, since both PreInit and Init read BaseAnimatedAusUri through it.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
End Class
#End Region
