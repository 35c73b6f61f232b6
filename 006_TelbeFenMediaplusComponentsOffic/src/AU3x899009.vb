' Runs one Html-type exercise unit built on an embedded Flash animation, through the lifecycle
' phases the base model defines. PreInit checks that the unit's HTML page exists and resets the
' shared HTML container. Init copies and extracts the animation files into the working folder and
' points the container at that same page. Test reads Flash variables to set a 0 or 100 score and
' build the result message. TestComplete closes the explorer window, empties the working folder
' and closes the container. Each phase wraps unexpected errors in a WindowsApplicationException
' carrying its own error number.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms


Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.My.Component

Friend Class AU3x899009
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Only the first member has an explicit value; each later one is one higher, so Init_Error is
    ''' 74522368 and TestComplete_Error is 74522372.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x899009_PreInit_Error = 74522367
        AU3x899009_Init_Error
        AU3x899009_InitComplete_Error
        AU3x899009_PreTest_Error
        AU3x899009_Test_Error
        AU3x899009_TestComplete_Error
    End Enum

#Region " Properties "
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member with the same name, so code that reaches this object through a
    ''' base-typed reference does not use this property; both accessors go straight to pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
          Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
          Me.pioPaths = value
        End Set
    End Property
#End Region

    Public Overrides Function PreInit() As ReadyState

        Dim lioReadyState As ReadyState
        Dim loTools As New Tools.Common()

        TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreInit")

        ' The URL built here from BaseAnimatedAusUri, the Var_MES_Reference folder and the HTML
        ' file name must stay identical to the one Init passes to SetContentPath.
        Try

            '----- Verification de l'existence du fichier SCO.Html
            lioReadyState = My.Component.PreInit.IsHtmlFileExist( _
                    loTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), _
                    Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' A non-Ok state is returned unchanged. The container is not reset and base PreInit is
            ' not called in that case.
            If lioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
                Return lioReadyState
            End If

          '----- Si le conteneur Html existe (ApplicationManager.HtmlContainer non null), 
          '----- le détruire avant d'en créer un nouveau
          My.Component.ApplicationManager.InitHtmlContainer(resources.Title)
        Catch loEx As WindowsApplicationException
          ' WindowsApplicationException is rethrown as is, so an error number set deeper down is
          ' kept rather than replaced by the PreInit number.
          TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
          Throw
        Catch ex As Exception
          Dim loEx As New WindowsApplicationException( _
                  "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                  MyClass.GetType.ToString, ex)
          loEx.ErrorNumber = enuExceptionNumber.AU3x899009_PreInit_Error
          Trace.TraceError("Error : " & loEx.ToString)
          TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
          Throw loEx
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
        ' The base PreInit result is reached only when the file check passed and the container
        ' reset did not throw.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState
        Dim loFolderInfos As Plugin.Base.Component.FolderInfos
        Dim loFileInfos As Plugin.Base.Component.FileInfos
        Dim loTools As New Tools.Common()

        TraceHelp.DebutTrace(MyClass.GetType.ToString, "Init")

        Try

            '----- On charge le template du flash qui sera mixé avec les données xml
            loFolderInfos = New Plugin.Base.Component.FolderInfos()
            ' Files come from the Anims subfolder of the source path and go to a subfolder of the
            ' working folder named by Var_MES_Reference, which is also the folder segment in the
            ' page URL.
            loFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            loFolderInfos.DestinationFolder = IO.Path.Combine( _
                Me.Paths.WorkingFolder(Me.Resources), Resources.GetStringValue("Var_MES_Reference"))

            loFileInfos = New Plugin.Base.Component.FileInfos( _
                            Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            loFolderInfos.FileInfosList.Add(loFileInfos)
            ' The archive is first copied under its destination name and then extracted from its
            ' source location into the same destination folder.
            Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            Plugin.Base.Component.FileSystem.ExtractFile( _
              IO.Path.Combine(loFolderInfos.SourceFolder, _
              Resources.GetStringValue("File_SourceName_1")), loFolderInfos.DestinationFolder, True)

            '----- Positionner le chemin du fichier Flash dans le conteneur Html
            My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                    loTools.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), _
                    Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch loEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    MyClass.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x899009_Init_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw loEx
        Finally
            ' The Finally block also runs on the throw paths, so the locals are cleared whether or
            ' not Init succeeds.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loTools = Nothing
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(MyClass.GetType.ToString, "InitComplete")

        ' Nothing sits inside the Try, so this phase only adds tracing around the base
        ' InitComplete call.
        Try

        Catch loEx As WindowsApplicationException
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx As New WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                    MyClass.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x899009_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw loEx
        End Try

        TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

  Public Overrides Function PreTest() As ReadyState

    TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreTest")

    ' As in InitComplete, the Try is empty and the phase reduces to tracing plus the base PreTest
    ' call.
    Try

    Catch loEx As WindowsApplicationException
      TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim loEx As New WindowsApplicationException( _
              "Une erreur est survenue durant la phase de pré-test de la classe : " & _
              MyClass.GetType.ToString, ex)
      loEx.ErrorNumber = enuExceptionNumber.AU3x899009_PreTest_Error
      Trace.TraceError("Error : " & loEx.ToString)
      TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
      Throw loEx
    End Try

    TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
    Return MyBase.PreTest()

  End Function

  Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As ReadyState

    TraceHelp.DebutTrace(MyClass.GetType.ToString, "Test")

    Try

      ' flash initialise la note à zéro
      result = New Plugin.Interfaces.AssignedUnit.Result
      ' Score is all or nothing: 100 when the Flash variable Bravo converts to True, otherwise 0.
      result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

      ' AndAlso short-circuits, so NoCheck is read from Flash only when the score is not 100.
      Dim noCheck As Boolean = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"), Boolean)

      If (result.Score = 100) Then
        Dim itemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
        result.Message = My.Component.Test.CreateMESItems(resources.GetBaseStringValue("Html_WellDone_MES"), itemsChecked)
      Else

        Dim itemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString

        ' For example, with Bravo false and NoCheck true, the message uses Html_Response_A_MES
        ' with the HTML-encoded ItemsNotChecked. With NoCheck false, it uses Html_Response_B_MES
        ' instead.
        If (noCheck) Then
          result.Message = My.Component.Test.CreateMESItems(resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
        Else
          result.Message = My.Component.Test.CreateMESItems(resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
        End If

      End If

    Catch loEx As WindowsApplicationException
      TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim loEx As New WindowsApplicationException( _
          "Une erreur est survenue durant la phase du test de la classe : " & _
        MyClass.GetType.ToString, ex)
      loEx.ErrorNumber = enuExceptionNumber.AU3x899009_Test_Error
      Trace.TraceError("Error : " & loEx.ToString)
      TraceHelp.FinTrace(MyClass.GetType.ToString, "Test")
      Throw loEx
    End Try

    TraceHelp.FinTrace(MyClass.GetType.ToString, "Test", "Ok")
    ' Success always returns a fresh Ok state, and the base Test is not called.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)

  End Function

  Public Overrides Function TestComplete() As ReadyState

    Dim loMessageBoxContent As New MessageBoxContent

    TraceHelp.DebutTrace(MyClass.GetType.ToString, "TestComplete")

    Try

      ' The inner Catch takes every exception type, including WindowsApplicationException. Cleanup
      ' failures therefore become a warning dialog state instead of reaching the outer handlers.
      Try

        My.Component.TestComplete.CloseExplorerWindow(Resources)

        ' The working folder is emptied only after the explorer-window close call returns without
        ' throwing.
        Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

      Catch ex As Exception
        loMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
        loMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
        loMessageBoxContent.Buttons = MessageBoxButtons.OK
        loMessageBoxContent.Icon = MessageBoxIcon.Warning
        TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
        ' This early return skips CloseHtmlContainer and base TestComplete. The container stays
        ' open while the user acts on the OK-only warning box.
        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, loMessageBoxContent)
      End Try

      ' fermeture de l'application html
      My.Component.ApplicationManager.CloseHtmlContainer()

    Catch loEx As WindowsApplicationException
      TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim loEx As New WindowsApplicationException( _
              "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
              MyClass.GetType.ToString, ex)
      loEx.ErrorNumber = enuExceptionNumber.AU3x899009_TestComplete_Error
      Trace.TraceError("Error : " & loEx.ToString)
      TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
      Throw loEx
    End Try

    TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
    ' The base TestComplete runs only after cleanup succeeded and the container was closed.
    Return MyBase.TestComplete()

  End Function

End Class
