' Runs an HTML assigned unit through its lifecycle of PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks that the HTML content file exists at a URL built from the
' animated-units base URI, the reference value and the file name, then calls InitHtmlContainer.
' Init copies and extracts the animation file into the working folder and points HtmlContainer at
' that same URL. Test reads variables from the "flash" element to set the score and the message,
' and TestComplete closes the window, empties the working folder and closes the container. Each
' method brackets its work with DebutTrace/FinTrace, passes WindowsApplicationException through
' unchanged, and wraps any other exception with its own error number.
Imports TelbeFen.Common.Components
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports System.Web.HttpUtility
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU3x899007
  Inherits AssignedUnitModel

#Region "Members of the class"
#Region "Constant"
  ''' <summary>
  ''' Error numbers attached to wrapped exceptions, one value per lifecycle method, so a logged
  ''' number shows which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber As Integer
    ''' <summary>Erreur dans la méthode PreInit.</summary>
    AU3x899007_PreInit_Error = 74522355
    ''' <summary>Erreur dans la méthode Init.</summary>
    AU3x899007_Init_Error = 74522356
    ''' <summary>Erreur dans la méthode InitComplete.</summary>
    AU3x899007_InitComplete_Error = 74522357
    ''' <summary>Erreur dans la méthode PreTest.</summary>
    AU3x899007_PreTest_Error = 74522358
    ''' <summary>Erreur dans la méthode Test.</summary>
    AU3x899007_Test_Error = 74522359
    ''' <summary>Erreur dans la méthode TestComplete.</summary>
    AU3x899007_TestComplete_Error = 74522360
  End Enum
#End Region

#Region "AU Properties"

  Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
    Get
      Return AssignedUnitModel.enuAuType.Html
    End Get
  End Property

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return New System.Guid()
    End Get
  End Property

  Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
    Get
      ' DirectCast throws InvalidCastException when pioPaths holds a different Paths type. Shadows
      ' hides the base Paths member only when it is reached through this class's type.
      Return DirectCast(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
    End Get
    Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
      Me.pioPaths = value
    End Set
  End Property

#End Region

#End Region

#Region "AU Methods"

  ''' <summary>
  ''' Réalise le pré-initialisation de la classe.
  ''' </summary>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState
    Dim outReadyState As AssignedUnit.ReadyState
    Dim locCommon As New Tools.Common()

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

    Try
      ' The URL is base URI, then reference, then HTML file name. Init builds the identical URL
      ' for SetContentPath, so both calls must change together.
      outReadyState = My.Component.PreInit.IsHtmlFileExist(locCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)

      ' Any state other than Ok goes straight back to the caller, skipping InitHtmlContainer and
      ' the base PreInit. FinTrace is called by hand because there is no Finally block.
      If outReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return outReadyState
      End If

      ' The container is titled with the unit's resource title.
      My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      ' Throw without an argument keeps the original stack and error number, so exceptions already
      ' wrapped in a lower layer are not wrapped again.
      Throw
    Catch ex As Exception
      ' Every other exception is wrapped with the PreInit error number and logged before it is
      ' thrown.
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_PreInit_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw locEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
    ' The base PreInit result is returned only when the file check succeeded.
    Return MyBase.PreInit()
  End Function

  ''' <summary>
  ''' Réalise l'initialisation de la classe.
  ''' </summary>
  Public Overrides Function Init() As AssignedUnit.ReadyState
    Dim locFolderInfos As FolderInfos
    Dim locFileInfos As FileInfos
    Dim locCommon As New Tools.Common()

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

    Try
      'Copie des fichiers d'animation dans le working folder de l'unité d'assemblage.
      locFolderInfos = New FolderInfos()
      'Définition du dossier source.
      locFolderInfos.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
      'Définition du dossier de destination.
      locFolderInfos.DestinationFolder = System.IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
      ' Only one source/destination file pair is copied.
      locFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
      locFolderInfos.FileInfosList.Add(locFileInfos)

      'Copie du fichier.
      TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(locFolderInfos)
      ' The extraction reads the file from the source Anims folder, not from the copy just made,
      ' and unpacks it into the destination folder.
      TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(locFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), locFolderInfos.DestinationFolder, True)

      'Configuration de l'emplacement du fichier de pagination.
      My.Component.ApplicationManager.HtmlContainer.SetContentPath(locCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw
    Catch ex As Exception
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_Init_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw locEx
    Finally
      ' Finally runs on both the success and the failure path, releasing the locals before the
      ' base Init is called or the exception leaves.
      locFolderInfos = Nothing
      locFileInfos = Nothing
      locCommon = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

    Return MyBase.Init()
  End Function

  ''' <summary>
  ''' Réalise la post-initialisation de la classe.
  ''' </summary>
  Public Overrides Function InitComplete() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
    ' The body is empty, so the method only traces and returns the base InitComplete result.
    Try
      'Rien a faire ici pour une unité d'assemblage HTML.
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw
    Catch ex As Exception
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_InitComplete_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw locEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function

  ''' <summary>
  ''' Réalise le pré-test de la classe.
  ''' </summary>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
    ' The body is empty, so only the base PreTest result is returned.
    Try
      'Rien à faire pour le pré - test.
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw
    Catch ex As Exception
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_PreTest_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw locEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
    Return MyBase.PreTest()
  End Function

  ''' <summary>
  ''' Réalise le test de la classe.
  ''' </summary>
  ''' <param name="result">Résultat du test de l'unité d'assemblage.</param>
  Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
    TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
    Try
      ' The caller's Result is replaced through ByRef, so any earlier Result is discarded.
      result = New Result()
      ' The score is only ever 100 or 0. CBool(Nothing) gives False, so a missing "Bravo" value
      ' scores 0. A value that cannot be converted throws InvalidCastException, which is wrapped
      ' as the Test error.
      result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
      ' NoCheck is read only when the score is not 100: it only decides between message A and
      ' message B when the score is 0.
      Dim locNoCheck As Boolean = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}), Boolean)
      Dim locItemsChecked As String
        If result.Score = 100 Then
          ' ToString throws if "ItemsChecked" comes back as Nothing. That exception is then
          ' wrapped as the Test error.
          locItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
          result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), locItemsChecked)
        Else
          ' On failure the unchecked items are listed. They are HTML-encoded before being inserted
          ' into the message template.
          locItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()
          ' A true NoCheck selects response A, otherwise response B.
          If locNoCheck = True Then
            result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(locItemsChecked))
          Else
            result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(locItemsChecked))
          End If
        End If
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw
    Catch ex As Exception
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_Test_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw locEx
    End Try

    ' Test returns Ok directly rather than the base Test result.
    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
  End Function

  ''' <summary>
  ''' Réalise le post-test de la classe.
  ''' </summary>
  Public Overrides Function TestComplete() As AssignedUnit.ReadyState
    ' The dialog content is used only when cleanup fails.
    Dim oMessageBoxContent As New MessageBoxContent()

    TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
    Try
      ' The inner Try turns any failure while closing the window or emptying the folder into a
      ' ShowDialogAndWaitForManualAction state with a warning box, instead of an exception. If
      ' CloseExplorerWindow throws, the folder is not emptied, and CloseHtmlContainer and the base
      ' TestComplete are skipped.
      Try
        My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
        TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
      Catch locEx As Exception
        oMessageBoxContent.Message = Me.Resources.GetStringValue("General_Message_AP")
        oMessageBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
        oMessageBoxContent.Buttons = MessageBoxButtons.OK
        oMessageBoxContent.Icon = MessageBoxIcon.Warning
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
      End Try

      ' This line is reached only after both cleanup steps succeed. A failure here goes to the
      ' outer handlers and is thrown, not shown as a dialog.
      My.Component.ApplicationManager.CloseHtmlContainer()
    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw
    Catch ex As Exception
      Dim locEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
      locEx.ErrorNumber = enuExceptionNumber.AU3x899007_TestComplete_Error
      Trace.TraceError("Error : " & locEx.ToString())
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw locEx
    End Try
    TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
    Return MyBase.TestComplete()
  End Function

#End Region


End Class
