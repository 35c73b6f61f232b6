' Runs one graded PowerPoint exercise through the AssignedUnitModel lifecycle. PreInit checks the
' application and saves the user's settings, and Init copies the exercise file into the working
' folder and opens it. InitComplete switches to slide master view, tags the existing shapes and
' saves. PreTest validates the opened presentation against those tags, Test scores what changed in
' the second design's first custom layout, and TestComplete restores the settings and closes the
' files. The phases share state through userParameters (PreInit), presentation (Init) and
' shapeCount (InitComplete), so they must run in that order. Each phase returns the first
' ReadyState that is not Ok, and any exception that is not already a WindowsApplicationException
' is wrapped with a phase-specific enuExceptionNumber.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Class AU2x8506
  Inherits AssignedUnitModel

  Public Overrides ReadOnly Property Guid() As System.Guid
    Get
      Return System.Guid.Empty
    End Get
  End Property

#Region "Shortcuts"
  ''' <summary>
  ''' Typed view over the inherited pioPaths storage. The getter casts it back to Component.Paths,
  ''' so CType throws if an object of another type was stored there. Paths(Resources) is used below
  ''' as the working destination folder.
  ''' </summary>
  Protected Property Paths() As Component.Paths
    Set(ByVal value As Component.Paths)
      pioPaths = value
    End Set
    Get
      Return CType(pioPaths, Component.Paths)
    End Get
  End Property
#End Region

#Region "Interface IAssignedUnit"

  Public Overrides Function PreInit() As ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

    Try
      Dim oReadyState As ReadyState

      ' The checks run in sequence, and the first non-Ok ReadyState is returned unchanged, so
      ' later steps such as saving the user parameters are skipped.
      oReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return oReadyState
      End If

      oReadyState = My.Component.PreInit.IsDialogBoxClosed(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return oReadyState
      End If

      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

      ' userParameters is reused by Init and TestComplete; if PreInit has not run, those calls
      ' receive Nothing.
      userParameters = My.Component.PreInit.SaveParamApplication(Resources)

      oReadyState = My.Component.PreInit.FinalTasks(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return oReadyState
      End If

    Catch wae As WindowsApplicationException
      ' An exception already of this type keeps its own error number; only the trace is closed
      ' before it is rethrown.
      Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw
    Catch ex As Exception
      ' Any other exception is wrapped, keeping it as the inner exception, tagged with this
      ' phase's enuExceptionNumber, logged through Trace, and thrown in place of the original.
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_preinit_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw wae
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' Reached only when every check above was Ok; the base implementation then supplies the
    ' phase's result.
    Return MyBase.PreInit()

  End Function

  Public Overrides Function Init() As ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
    ' Declared outside the Try so the Finally block can release it on every exit path.
    Dim fileInfos As Client.Plugin.Base.Component.FileInfos

    Try
      Dim oReadyState As ReadyState

      oReadyState = My.Component.Init.CommonTasks(Resources, Paths)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return oReadyState
      End If

      ' Builds a one-file copy job from the exercise source folder to the working folder
      ' Paths(Resources), using the names stored under the File_SourceName_1 and
      ' File_DestinationName_1 resource keys.
      Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos()
      folderInfos.SourceFolder = Paths.SourceFilePath
      folderInfos.DestinationFolder = Paths(Resources)

      fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      folderInfos.FileInfosList.Add(fileInfos)

      Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

      ' PowerPoint is activated before the copied file is opened.
      My.Component.ApplicationManager.Application.Activate()

      ' openFile receives the resource key itself, not its resolved value as the FileInfos above
      ' did. The result is kept in the presentation field for InitComplete, PreTest and Test.
      presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

      ' The window is maximized only when a presentation came back.
      If presentation IsNot Nothing Then
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
      End If

      ' Both calls take the userParameters saved in PreInit, so Init depends on PreInit having run
      ' first.
      My.Component.Init.SaveParamPresentation(userParameters)

      My.Component.Init.FinalTasks(Resources, Paths, userParameters)

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "Init")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_init_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "Init")
      Throw wae
    Finally
      fileInfos = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init()

  End Function

  Public Overrides Function InitComplete() As ReadyState
    ' The tagger is created before the Try so Finally can release it.
    Dim ocpowtag As New Tag
    Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

    Try
      Dim oReadyState As ReadyState

      ' The remaining steps run in a fixed order: switch to slide master view, tag the designs'
      ' shapes, tag the second design's first custom layout (the one Test inspects), retag
      ' layouts, then save through the FileSave command. TagDesignSM's return value is stored in
      ' shapeCount for PreTest. Tagging reads ActivePresentation rather than the presentation
      ' field. Designs(2) uses 1-based COM indexing, so it needs at least two designs.
      My.Component.InitComplete.CommonTasks(presentation)

      'choix de afficher le masque des diapositives
      My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")

      'Tag le design
      shapeCount = ocpowtag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)

      'Tag la mise en page  "Titre et texte"
      ocpowtag.TagSlideMasterLayout(My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.CustomLayouts(1))
      'changer la mise en page de la diapositive
      ocpowtag.TagDesignLayoutSM(My.Component.ApplicationManager.Application.ActivePresentation, 0, 0)

      'enregistrement du présentation
      My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

      'Vérifie les résultats des fonctions éxécutées dans la fonction InitComplete
      oReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
      ' The tagging and saving calls above produce no ReadyState, so only FinalTasks can stop the
      ' phase here.
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return oReadyState
      End If

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_initcomplete_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
      Throw wae
    Finally
      ocpowtag = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
    Return MyBase.InitComplete()

  End Function

  Public Overrides Function PreTest() As ReadyState
    Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

    Try
      Dim oReadyState As ReadyState

      ' Each check must be Ok before scoring. SlidesOk is given 5 and NumberDesignsOk 2; Test
      ' later reads Designs(2).
      oReadyState = My.Component.PreTest.CommonTasks(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      My.Component.ApplicationManager.Activate(False)

      ' GetPresentation receives the presentation field and the resolved File_DestinationName_1
      ' name, the same file Init copied and opened.
      oReadyState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      oReadyState = My.Component.PreTest.IsPresentationActive(Resources, presentation)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      oReadyState = My.Component.PreTest.TagOk(Resources, presentation)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      oReadyState = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      oReadyState = My.Component.PreTest.NumberDesignsOk(Resources, presentation, 2)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      ' shapeCount comes from InitComplete's TagDesignSM, so this check only makes sense after
      ' InitComplete ran on the same instance.
      oReadyState = My.Component.PreTest.TagShapesDesignsOk(Resources, presentation, shapeCount)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      ' The 0, 0 arguments match those InitComplete gave TagDesignLayoutSM.
      oReadyState = My.Component.PreTest.TagDesignsLayoutSMOk(Resources, presentation, 0, 0)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

      oReadyState = My.Component.PreTest.FinalTasks(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return oReadyState
      End If

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_pretest_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
      Throw wae
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
    Return MyBase.PreTest()

  End Function

  Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
    ' The counters start at 0 and False because PlaceHolder only increments or sets them and never
    ' resets them.
    Dim iCount As Integer = 0
    Dim oInfosLayoutSM As Boolean = False
    Dim oNewDesignOccured As Boolean = False
    Dim oNewShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing
    Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
    result = New AssignedUnit.Result

    Try
      ' Vérifie que les places holder ont bien été supprimés dans la mise en page de la Diapo
      If PlaceHolder(presentation.Designs(2).SlideMaster.CustomLayouts(1), oNewDesignOccured, iCount, oInfosLayoutSM, oNewShape) <> 6 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie que d'autres objets graphiques auraient été ajoutés
      If oInfosLayoutSM = True Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_C")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie que la mise en page 732656 n'a bien est supprimé , cad seulement la formme SDF
      If iCount = 0 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie qu'un seul objet graphique a bien été supprimé dans la mise en page
      If iCount > 1 Or oNewDesignOccured = True Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_D")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifie qu'un objet image a bien été inséré à la place de la forme
      If oNewShape.Name.ToLower.StartsWith("Picture Placeholder".ToLower) = False And oNewShape.Name.ToLower.StartsWith("ClipArt Placeholder".ToLower) = False Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_E")
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      Else
        ' Vérifie que ce n'est pas un clipart
        If oNewShape.Name.ToLower.StartsWith("ClipArt Placeholder".ToLower) = True Then
          result.Score = 0
          result.Message = Resources.GetStringValue("Html_Response_F")
          Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
          Return New ReadyState(ReadyState.EnuReadyState.Ok)
        Else
          ' Worked case: a layout of 7 shapes, 6 unflagged plus one flagged named "Picture
          ' Placeholder 7", returns 6 with iCount 1 and both flags False, and lands here.
          result.Score = 100
          result.Message = Resources.HtmlWellDone
        End If
      End If

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "Test")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_test_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "Test")
      Throw wae
    Finally
      oNewShape = Nothing
    End Try
    ' Every failed check above also returns Ok; a wrong answer is reported through result, not
    ' through ReadyState.
    Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As ReadyState

    Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

    Try
      Dim oReadyState As ReadyState

      ' A non-Ok result skips the normal closing sequence. For the None state, the files in the
      ' working and template folders are closed first. In every non-Ok case, the application
      ' parameters saved in PreInit are restored before returning.
      oReadyState = My.Component.TestComplete.CommonTasks(Resources)

      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
          ' On ferme tous les classeurs ouvert sur le client JALRALOR
          Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
          If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            My.Component.TestComplete.RestoreParamApplication(userParameters)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return closeState
          End If
        End If
        ' On remet les paramétres de l'utilisateur
        My.Component.TestComplete.RestoreParamApplication(userParameters)
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

      ' On remet les paramétres de l'utilisateur
      My.Component.TestComplete.RestoreParamPresentation(userParameters)

      ' Ferme le fichier de travail
      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      ' Presentation settings are restored before the working file (index 1) is closed.
      ' Application settings are restored only after the other files close successfully.
      oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

      ' On remet les paramétres de l'utilisateur
      My.Component.TestComplete.RestoreParamApplication(userParameters)

      ' Closes whatever is still open in the working and template folders before the application
      ' is released for a hidden presentation.
      oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

      ' Desactivation de l'application si une présentation cachée est ouverte
      My.Component.TestComplete.QuitAppForHiddenPresentation()

      oReadyState = My.Component.TestComplete.FinalTasks(Resources, Paths)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_testcomplete_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw wae
    Finally
      ' presentation is cleared on every exit from this phase, including early returns and
      ' exceptions.
      presentation = Nothing
    End Try
    Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
    Return MyBase.TestComplete()

  End Function

#End Region

#Region "Fonctions Privees"

  ' Compte le nombre d'éléments supplémentaire pour la mise en page
  Private Function PlaceHolder(ByVal masterCustomLayout As Microsoft.Office.Interop.PowerPoint.CustomLayout, _
                               ByRef isNewObject As Boolean, _
                               ByRef newPlaceHolderCount As Integer, _
                               ByRef isNewPicture As Boolean, _
                               Optional ByRef placeHolderShape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing) As Integer

    ' Walks the layout's shapes with 1-based COM indexes, passing String.Empty to CheckTag. A
    ' flagged placeholder increments newPlaceHolderCount and becomes placeHolderShape. Any other
    ' flagged shape sets isNewObject, and a flagged picture also sets isNewPicture. Unflagged
    ' shapes are counted, and that count is returned.
    Dim ochk As New Tag
    Dim iCountTag As Integer = 0

    Tracehelp.DebutTrace(Me.GetType.ToString, "PlaceHolder")
    Try
      Dim bCountTag As Boolean

      ' Pour chaque elements dans la mise en page ELEMENT SUPPLEMENTAIRE => retourne FALSE
      For i As Integer = 1 To masterCustomLayout.Shapes.Count

        bCountTag = ochk.CheckTag(masterCustomLayout.Shapes.Item(i), String.Empty)

        If bCountTag = True Then
          If masterCustomLayout.Shapes.Item(i).Type = Microsoft.Office.Core.MsoShapeType.msoPlaceholder Then
            newPlaceHolderCount = newPlaceHolderCount + 1
            ' With several flagged placeholders the last one is kept; Test rejects that case
            ' anyway through iCount > 1.
            placeHolderShape = masterCustomLayout.Shapes.Item(i)
          Else
            ' Indique qu'un autre objet que les Places Holder avaient été ajoutés
            isNewObject = True

            If masterCustomLayout.Shapes.Item(i).Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
              isNewPicture = True
            End If
          End If
        Else
          iCountTag = iCountTag + 1
        End If
      Next

      ' An empty layout returns 0 and leaves every ByRef output as the caller passed it.
      Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder", "iCountTag")
      Return iCountTag

    Catch wae As WindowsApplicationException
      Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
      Throw
    Catch ex As Exception
      Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction PlaceHolder du point : " & Me.GetType.ToString, ex)
      wae.ErrorNumber = enuExceptionNumber.AU2x8506_placeholder_error
      Trace.TraceError("Error : " & wae.ToString)
      Tracehelp.FinTrace(Me.GetType.ToString, "PlaceHolder")
      Throw wae
    Finally
      ochk = Nothing
    End Try
  End Function

#End Region

#Region "Declaration"

  ''' <summary>
  ''' Saved by PreInit, passed to Init's calls and restored in TestComplete.
  ''' </summary>
  Private userParameters As Tools.UserParameters
  ''' <summary>
  ''' Set by InitComplete from TagDesignSM and checked in PreTest.
  ''' </summary>
  Private shapeCount As Integer
  ''' <summary>
  ''' Opened in Init, used by InitComplete, PreTest and Test, and cleared in TestComplete.
  ''' </summary>
  Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
#End Region

#Region "Erreurs Personnalisees"
  ''' <summary>
  ''' One number per lifecycle phase plus PlaceHolder, set on wrapped exceptions so the failing step
  ''' can be identified.
  ''' </summary>
  Friend Enum enuExceptionNumber
    AU2x8506_preinit_error = 74531958
    AU2x8506_init_error = 74531959
    AU2x8506_initcomplete_error = 74531960
    AU2x8506_pretest_error = 74531961
    AU2x8506_test_error = 74531962
    AU2x8506_testcomplete_error = 74531963
    AU2x8506_placeholder_error = 74531964
  End Enum
#End Region

End Class
