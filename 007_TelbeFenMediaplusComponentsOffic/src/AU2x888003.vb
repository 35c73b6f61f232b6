' Runs an HTML-based assigned unit through the host's lifecycle (PreInit, Init, InitComplete,
' PreTest, Test, TestComplete), with the page kept in the shared HTML container of
' My.Component.ApplicationManager. PreInit checks that the page exists and initializes the
' container. Init loads the page into it. Test scores the learner from a variable read out of the
' page, and TestComplete closes the container. Every phase is wrapped by DebutTrace/FinTrace. Each
' phase passes WindowsApplicationException through unchanged and wraps any other exception with a
' phase-specific error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common

''' <summary>
'''A different answer
''' </summary>
''' <remarks>Do not add marks, feedback, conversion or anything, is managed by ancestors classes</remarks>
Class AU2x888003
 Inherits AssignedUnitModel
 #Region "Enumerations"
 ''' <summary>
 ''' One error number per lifecycle phase, consecutive from 74532165 to 74532170. The number set on
 ''' a wrapped exception identifies both this class and the failing phase. AU2x888004 continues the
 ''' range from 74532171.
 ''' </summary>
 Private Enum enuexceptionnumber As Integer
  AU2x888003_preinit_error = 74532165
  AU2x888003_init_error = 74532166
  AU2x888003_initcomplete_error = 74532167
  AU2x888003_pretest_error = 74532168
  AU2x888003_test_error = 74532169
  AU2x888003_testcomplete_error = 74532170
 End Enum
 #End Region

 #Region "Constructors & Destructors"
 ''' <summary>
 ''' Ninit Jalralor book component class
 ''' </summary>
 Public Sub New()
  MyBase.New()
 End Sub
 #End Region

 #Region "Properties"
 ''' <summary>
 ''' Reports the unit as Html, which matches the HTML container that every phase drives.
 ''' </summary>
 Public Overrides ReadOnly Property Type() As enuAuType
  Get
   Return enuAuType.Html
  End Get
 End Property
 ''' <summary>
 ''' Unit GUID
 ''' </summary>
 Public Overrides ReadOnly Property Guid As System.Guid
  Get
   '--------------------------------------------------------------------------------------------------
   'PAS DE GUID POUR CET AU
   '--------------------------------------------------------------------------------------------------
  End Get
 End Property

 ''' <summary>
 ''' Exposes the inherited pioPaths field as Component.Paths so that BaseAnimatedAusUri can be read.
 ''' The DirectCast throws InvalidCastException if pioPaths holds another type, and PreInit or Init
 ''' wrap that as their phase error.
 ''' </summary>
 Protected Shadows Property Paths() As Component.Paths
  Get
   Return DirectCast(pioPaths, Component.Paths)
  End Get
  Set(ByVal value As Component.Paths)
   Me.pioPaths = value
  End Set
 End Property
 #End Region

 #Region "Public methods"
 ''' <summary>
 ''' Init AssignedUnit
 ''' - Display Html page
 ''' </summary>
 ''' <returns>Return Ok</returns>
 Public Overrides Function PreInit() As ReadyState
  ' Holds the ReadyState from the page-existence check, which decides whether PreInit continues.
  Dim loResult As ReadyState
  Dim loCommon As Tools.Common = New Tools.Common

  '-------------------------------------------------------------------------------------------------------------
  'HISTORIQUE DES VERSIONS :
  '-------------------------------------------------------------------------------------------------------------
  '14/09/2015 - ajout de loresult = ris pour eviter la soucourverture du titre de la page par le title de la fenetre du navigateur internet.
  '-------------------------------------------------------------------------------------------------------------
  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

  Try
   ' The page URL joins the base animated-units URI, the Var_AnimComp_Reference resource and the
   ' HtmlContainer_FileName resource. Init builds the same three parts, so both calls must change
   ' together.
   loResult = My.Component.PreInit.IsHtmlFileExist(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
             Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
             Me.Resources.GetStringValue("HtmlContainer_FileName")), Me.Resources)

   ' A non-Ok check returns that state at once, skipping container initialization and
   ' MyBase.PreInit. On Ok, the container is initialized with the resource title before the base
   ' runs.
   If loResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
    Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
    Return loResult
   End If

   '14/09/2015
   My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
  Catch eex As WindowsApplicationException
   ' Already-wrapped exceptions are rethrown as they are, so their original error number is kept
   ' and not overwritten by this phase's number.
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   ' Any other exception becomes the inner exception of a new WindowsApplicationException, keeping
   ' the original cause and stack.
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_preinit_error

   ' The error is logged before FinTrace closes the trace bracket, and then the wrapped exception
   ' is thrown.
   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
   Throw loErrorEx
  End Try

  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
  ' Reached only after the existence check passed and the container was initialized.
  Return MyBase.PreInit
 End Function

 ''' <summary>
 ''' Points the container initialized in PreInit at the same URL that PreInit checked.
 ''' </summary>
 Public Overrides Function Init() As ReadyState
  Dim loCommon As Tools.Common = New Tools.Common

  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

  Try
   My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
             Me.Resources.GetStringValue("Var_AnimComp_Reference"), _
             Me.Resources.GetStringValue("HtmlContainer_FileName")))
  Catch eex As WindowsApplicationException
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_init_error

   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
   Throw loErrorEx
  Finally
   ' Runs on success and on both rethrow paths, dropping the helper reference before the method
   ' leaves.
   loCommon = Nothing
  End Try

  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
  Return MyBase.Init()
 End Function

 Public Overrides Function InitComplete() As ReadyState
  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
  Try
   ' Sets the shared InitComplete.testSave flag to False before the base InitComplete runs.
   My.Component.InitComplete.testSave = False
  Catch eex As WindowsApplicationException
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   ' Reuses the Init message text. The initcomplete error number is what tells the two phases
   ' apart.
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_initcomplete_error

   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
   Throw loErrorEx
  End Try

  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
  Return MyBase.InitComplete
 End Function
 ''' <summary>
 ''' Execute pretest methods
 ''' </summary>
 ''' <remarks>Is just calling ancestors class treatment</remarks>
 Public Overrides Function PreTest() As ReadyState
  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
  ' The Try body is empty, so PreTest only traces and returns MyBase.PreTest().
  Try
  Catch eex As WindowsApplicationException
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_pretest_error

   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
   Throw loErrorEx
  End Try

  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
  Return MyBase.PreTest()
 End Function

 Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

  Try
   ' Replaces whatever Result the caller passed ByRef, so prior score and message are discarded.
   result = New Client.Plugin.Interfaces.AssignedUnit.Result
   ' Reads the page's Bravo variable through GetVariable on the flash element and converts it with
   ' CBool. True gives 100 and False gives 0. For example, "true" gives 100, while a value CBool
   ' cannot convert, such as "abc", throws InvalidCastException and is wrapped as test_error.
   result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

   ' The score can only be 0 or 100, so this branch picks the failure or the success message from
   ' the base resources.
   If result.Score = 0 Then
    result.Message = Me.Resources.GetBaseStringValue("Html_Response_A_AnimComp")
   Else
    result.Message = Me.Resources.GetBaseStringValue("Html_WellDone_AnimComp") 'Bravo
   End If
  Catch eex As WindowsApplicationException
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_test_error

   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")
   Throw loErrorEx
  End Try

  ' Returns Ok whatever the score; pass or fail travels only in result.
  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
  Return New ReadyState(ReadyState.EnuReadyState.Ok)
 End Function

 ''' <summary>
 ''' Execute Close functions
 ''' </summary>
 Public Overrides Function TestComplete() As ReadyState
  Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

  Try
   ' Closes the container that PreInit initialized, before the base TestComplete runs.
   My.Component.ApplicationManager.CloseHtmlContainer()
  Catch eex As WindowsApplicationException
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
   '18/04/2007 : Reprise des exceptions deja geree 
   Throw

  Catch ex As Exception
   Dim loErrorEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
   loErrorEx.ErrorNumber = enuexceptionnumber.AU2x888003_testcomplete_error

   Trace.TraceError("Error : " & loErrorEx.ToString)
   Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
   Throw loErrorEx
  End Try

  Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
  Return MyBase.TestComplete()
 End Function
 #End Region

End Class
