' Two HTML-type assigned units show an animated HTML page in a container and score it. PreInit
' builds the page address from the base animated-units URI and two resource values, checks that
' the file exists, then opens the container with the resource title. Init loads the same address
' into that container, and InitComplete clears a save flag on My.Component. Test reads a page
' variable to set a score of 0 or 100 and a message, and TestComplete closes the container. Any
' failure that is not already a WindowsApplicationException is wrapped with a class-specific error
' number, traced and rethrown.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component

''' <summary>
''' Runs the phase sequence PreInit, Init, InitComplete, PreTest, Test, TestComplete against the
''' container held by My.Component.ApplicationManager, so each phase relies on the container state
''' left by the earlier ones.
''' </summary>
Friend Class AU2x888001
   Inherits AssignedUnitModel

#Region "Members"

#Region "Properties"
   ''' <summary>
   ''' Reports the HTML unit kind to the base model, which matches the HTML container work done in
   ''' the phase methods.
   ''' </summary>
   Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
      Get
         Return AssignedUnitModel.enuAuType.Html
      End Get
   End Property

   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return Nothing
      End Get
   End Property

   ''' <summary>
   ''' Typed view over the inherited pioPaths field. CType returns Nothing when the field is Nothing
   ''' and throws when it holds an incompatible type; either way the later use of
   ''' Paths.BaseAnimatedAusUri fails inside a Try and surfaces as that phase's wrapped error.
   ''' </summary>
   Protected Property Paths() As Paths
      Get
         Return CType(Me.pioPaths, Paths)
      End Get
      Set(ByVal value As Paths)
         Me.pioPaths = value
      End Set
   End Property
#End Region


#End Region

#Region "Methods"

#Region "Assigned Unit Events"
   ''' <summary>
   ''' When the page file check is not Ok, the method returns that state at once, before both the
   ''' container creation and MyBase.PreInit. The container therefore exists only when this phase
   ''' returned Ok.
   ''' </summary>
   Public Overrides Function PreInit() As ReadyState
      Dim loTools As New AssignedUnits.Tools.Common
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Dim loReady As ReadyState
      Try
         ' Address = CombineUrl(BaseAnimatedAusUri, value of "Var_AnimComp_Reference", value of
         ' "HtmlContainer_FileName"). Init rebuilds exactly the same address, so a change to a key
         ' or to the argument order must be made in both methods or the checked file and the
         ' loaded file will differ.
         loReady = My.Component.PreInit.IsHtmlFileExist(loTools.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)
         If loReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Return loReady
         End If
         ' The container is created only after the file check passes. Init, Test and TestComplete
         ' all act on ApplicationManager's container, so this call must run before them.
         My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
      Catch ex As Exceptions.WindowsApplicationException
         ' Exceptions that are already of the application type pass through unchanged; the bare
         ' Throw keeps their stack trace and their existing error number.
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw
      Catch ex As Exception
         ' Any other exception becomes the InnerException of a new WindowsApplicationException.
         ' That exception carries this phase's number from enuexceptionnumber, so a caller can
         ' tell which class and phase failed.
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_preinit_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw loEx
      End Try
      ' Each exit path (early return, either catch, or normal end) writes FinTrace exactly once,
      ' pairing it with the DebutTrace at entry.
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      ' On success, the final ready state comes from the base model.
      Return MyBase.PreInit()
   End Function

   Public Overrides Function Init() As ReadyState
      Dim loTools As New AssignedUnits.Tools.Common
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
      Try
         ' Points the container opened in PreInit at the same combined address. Any exception from
         ' this call that is not already of the application type is reported with the init error
         ' number.
         My.Component.ApplicationManager.HtmlContainer.SetContentPath(loTools.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_init_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw loEx
      Finally
         ' Finally runs after success and after both catch blocks, so the helper reference is
         ' released before the end trace or the throw.
         loTools = Nothing
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init
   End Function

   Public Overrides Function InitComplete() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
         ' Clears testSave on My.Component.InitComplete rather than on this unit; nothing else in
         ' these classes reads the flag.
         My.Component.InitComplete.testSave = False
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_initcomplete_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete
   End Function

   Public Overrides Function PreTest() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
      ' With an empty body, this phase only traces and returns MyBase.PreTest. Statements added
      ' inside the Try get the same wrapping and numbering as the other phases.
      Try
         ' ici, garder les instructions qui sont nécessaires au PreTest si besoin
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_pretest_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Returns Ok directly instead of calling MyBase.Test. Pass or fail is carried by result.Score,
   ''' not by the ready state.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
      Try
         ' result is ByRef and is replaced here, so any object the caller passed in is dropped. If
         ' GetVariable on "flash" with "Bravo" returns a value that CBool reads as True, such as
         ' the string "True", the score is 100 and the WellDone message is used. False or Nothing
         ' gives 0 and the Response_A message. A value CBool cannot convert throws and is wrapped
         ' as the test error. The score is therefore always 0 or 100.
         result = New Interfaces.AssignedUnit.Result
         'Si la variable flash défini dans le fichier html alors Score=100 sinon 0
         result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
         'Sélection du message approprié
         If result.Score = 0 Then result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp") Else result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
         'la valeur de result.score est renvoyée par la méthode Test. Veillez à ce que cette valeur soit dans ce cas comprise entre 0 et 100. 
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_test_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw loEx
      End Try
      ' Only this success path passes "Ok" as an extra trace argument.
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      Return New ReadyState(ReadyState.EnuReadyState.Ok)
   End Function

   Public Overrides Function TestComplete() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
         ' Ends the container lifetime begun by InitHtmlContainer in PreInit. Failures here use
         ' the testcomplete error number.
         My.Component.ApplicationManager.CloseHtmlContainer()
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888001_testcomplete_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete
   End Function
#End Region
#End Region

#Region "Description des erreurs"
   '*****************************************************************
   'Numéro des erreurs pour TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.AU2x888001
   '74532153	  Une erreur est survenue pendant la phase de preinit
   '74532154	  Une erreur est survenue pendant la phase d'init
   '74532155	  Une erreur est survenue pendant la phase d'initComplete
   '74532156	  Une erreur est survenue pendant la phase de PreTest
   '74532157	  Une erreur est survenue pendant la phase de Test
   '74532158	  Une erreur est survenue pendant la phase de TestComplete
   '****************************************************************
#End Region

#Region "Description des erreurs"
   ''' <summary>
   ''' Numbers attached to wrapped exceptions, one per phase. AU2x888002 continues with the next six
   ''' values, so each number is unique across both classes.
   ''' </summary>
   Private Enum enuexceptionnumber As Integer
      AU2x888001_preinit_error = 74532153 '74532153	  Une erreur est survenue pendant la phase de preinit
      AU2x888001_init_error = 74532154 '74532154	  Une erreur est survenue pendant la phase d'init
      AU2x888001_initcomplete_error = 74532155 '74532155	  Une erreur est survenue pendant la phase d'initComplete
      AU2x888001_pretest_error = 74532156 '74532156	  Une erreur est survenue pendant la phase de PreTest
      AU2x888001_test_error = 74532157 '74532157	  Une erreur est survenue pendant la phase de Test
      AU2x888001_testcomplete_error = 74532158 '74532158	  Une erreur est survenue pendant la phase de TestComplete
   End Enum
#End Region
End Class

''' <summary>
''' Uses the same phases, resource keys, page address and scoring as AU2x888001; only the error
''' numbers differ. Keeping the two in step means making any behaviour change in both classes.
''' </summary>
Friend Class AU2x888002
   Inherits AssignedUnitModel

#Region "Members"

#Region "Properties"
   Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
      Get
         Return AssignedUnitModel.enuAuType.Html
      End Get
   End Property

   Public Overrides ReadOnly Property Guid() As System.Guid
      Get
         Return Nothing
      End Get
   End Property

   ''' <summary>
   ''' Same cast over pioPaths as in AU2x888001, with the same result when the field is Nothing or
   ''' of another type.
   ''' </summary>
   Protected Property Paths() As Paths
      Get
         Return CType(Me.pioPaths, Paths)
      End Get
      Set(ByVal value As Paths)
         Me.pioPaths = value
      End Set
   End Property
#End Region


#End Region

#Region "Methods"

#Region "Assigned Unit Events"
   Public Overrides Function PreInit() As ReadyState
      Dim loTools As New AssignedUnits.Tools.Common
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
      Dim loReady As ReadyState
      Try
         ' Checks the file at the same combined address that Init later loads. Both calls must
         ' change together.
         loReady = My.Component.PreInit.IsHtmlFileExist(loTools.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)
         If loReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A non-Ok file check ends the phase here, without a container and without
            ' MyBase.PreInit.
            Return loReady
         End If
         ' Must succeed before Init, Test and TestComplete, which all use this container.
         My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         ' The bare Throw keeps the stack trace and the error number already set by lower code.
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
         ' Tags wrapped failures with this class's preinit number, 74532159, not AU2x888001's.
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_preinit_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      Return MyBase.PreInit()
   End Function

   Public Overrides Function Init() As ReadyState
      Dim loTools As New AssignedUnits.Tools.Common
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
      Try
         ' Loads the page into the container; it relies on PreInit having returned Ok so that
         ' InitHtmlContainer ran.
         My.Component.ApplicationManager.HtmlContainer.SetContentPath(loTools.CombineUrl(Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_AnimComp_Reference"), Me.Resources.GetStringValue("HtmlContainer_FileName")))
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_init_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
         Throw loEx
      Finally
         ' Runs on every exit path before the end trace or the rethrow.
         loTools = Nothing
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
      Return MyBase.Init
   End Function

   Public Overrides Function InitComplete() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
      Try
         ' Same reset of testSave as AU2x888001; these classes do not read it elsewhere.
         My.Component.InitComplete.testSave = False
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_initcomplete_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Return MyBase.InitComplete
   End Function

   Public Overrides Function PreTest() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
      ' The empty body leaves this phase to trace and delegate to MyBase.PreTest.
      Try
         ' ici, garder les instructions qui sont nécessaires au PreTest si besoin
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_pretest_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Return MyBase.PreTest()
   End Function

   ''' <summary>
   ''' Returns Ok whatever the score; the outcome is in result.
   ''' </summary>
   Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
      Try
         ' Replaces the caller's object through ByRef. The score comes from CBool on the "Bravo"
         ' variable: a value read as True gives 100 and the WellDone message, while False or
         ' Nothing gives 0 and the Response_A message.
         result = New Interfaces.AssignedUnit.Result
         'Si la variable flash défini dans le fichier html alors Score=100 sinon 0
         result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
         'Sélection du message approprié
         If result.Score = 0 Then result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp") Else result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp")
         'la valeur de result.score est renvoyée par la méthode Test. Veillez à ce que cette valeur soit dans ce cas comprise entre 0 et 100. 
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_test_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
      ' No call to MyBase.Test; the ready state is always Ok when no exception occurs.
      Return New ReadyState(ReadyState.EnuReadyState.Ok)
   End Function

   Public Overrides Function TestComplete() As ReadyState
      Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
      Try
         ' Closes the container that PreInit opened and Init filled.
         My.Component.ApplicationManager.CloseHtmlContainer()
      Catch ex As Exceptions.WindowsApplicationException
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw
      Catch ex As Exception
         Dim loEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
         loEx.ErrorNumber = enuexceptionnumber.AU2x888002_testcomplete_error
         Trace.TraceError("Error : " & loEx.ToString)
         Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
         Throw loEx
      End Try
      Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Return MyBase.TestComplete
   End Function
#End Region
#End Region

#Region "Description des erreurs"
   '*****************************************************************
   'Numéro des erreurs pour TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.AU2x888002
   '74532159	  Une erreur est survenue pendant la phase de preinit
   '74532160	  Une erreur est survenue pendant la phase d'init
   '74532161	  Une erreur est survenue pendant la phase d'initComplete
   '74532162	  Une erreur est survenue pendant la phase de PreTest
   '74532163	  Une erreur est survenue pendant la phase de Test
   '74532164	  Une erreur est survenue pendant la phase de TestComplete
   '****************************************************************
#End Region

#Region "Description des erreurs"
   ''' <summary>
   ''' Error numbers 74532159 to 74532164 follow directly after AU2x888001's 74532153 to 74532158,
   ''' with one per phase in the same order.
   ''' </summary>
   Private Enum enuexceptionnumber As Integer
      AU2x888002_preinit_error = 74532159 '74532159  Une erreur est survenue pendant la phase de preinit
      AU2x888002_init_error = 74532160 '74532160  Une erreur est survenue pendant la phase d'init
      AU2x888002_initcomplete_error = 74532161 '74532161  Une erreur est survenue pendant la phase d'initComplete
      AU2x888002_pretest_error = 74532162 '74532162  Une erreur est survenue pendant la phase de PreTest
      AU2x888002_test_error = 74532163 '74532163  Une erreur est survenue pendant la phase de Test
      AU2x888002_testcomplete_error = 74532164 '74532164  Une erreur est survenue pendant la phase de TestComplete
   End Enum
#End Region
End Class
