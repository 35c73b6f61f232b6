' Runs one Word-based assigned unit through its lifecycle phases. PreInit checks the application,
' empties the source folder, runs the common tasks and captures the user parameters. Init copies
' the template into the working folder under a new name, opens and activates it in Word, then
' adjusts the view. TestComplete restores the saved parameters, closes the working, other and
' folder files, and runs the final tasks. The phases share the userParameters and document fields,
' so they must run in order. Each phase closes its trace on every exit and wraps unexpected
' exceptions in a WindowsApplicationException that carries a phase-specific number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Friend Class AU3x8302
  Inherits AssignedUnitModel

  ''' <summary>
  ''' Filled by SaveUserParameters in PreInit and read by Init and TestComplete, so PreInit must run
  ''' before either of them, or they receive Nothing.
  ''' </summary>
  Private userParameters As Tools.UserParameters
  ''' <summary>
  ''' Set only in Init when the working copy is opened, and Nothing until then.
  ''' </summary>
  Private document As Microsoft.Office.Interop.Word.Document = Nothing
  Private documentManager As New Tools.DocumentManager
  Private hyphenPosition As Integer = 0
  Private spacePosition As Integer = 0
  Private listCharSpace As New List(Of Char)

  Public Overrides ReadOnly Property Guid As System.Guid
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Reads and writes the inherited pioPaths field and casts it to Component.Paths; CType throws if
  ''' pioPaths holds an incompatible object.
  ''' </summary>
  Protected Property Paths As Component.Paths
    Get
      Return CType(pioPaths, Component.Paths)
    End Get
    Set(value As Component.Paths)
      pioPaths = value
    End Set
  End Property

#Region "Tasks"
#Region "Preinit"
  '''--------------------------------------------------------------------
  ''' <exclude />
  ''' <remarks>Trace Ok</remarks>
  Public Overrides Function PreInit() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
    Try
      ' A failed application check returns its own ReadyState at once, so the folder is not
      ' emptied and no user parameters are saved.
      Dim oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return oReadyState
      End If

      'vidage du répertoire de travail
      FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources, False))

      'executer Au 101  de Pre Init et recuperer eNonconso 
      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

      'enregistrement des Params user
      userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)


    Catch oExc As WindowsApplicationException
      ' Exceptions that are already WindowsApplicationException keep their number and stack trace;
      ' only the trace is closed before the bare rethrow.
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw

    Catch ex As Exception
      ' Any other failure is wrapped with the PreInit error number and logged before it is thrown.
      Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
      oExc.ErrorNumber = enuExceptionNumber.AU3x8302_PreInit_Error
      Trace.TraceError("Error : " & oExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
      Throw oExc

    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
    ' The base PreInit result is returned only once validation, folder cleanup, common tasks and
    ' parameter capture have all finished without error.
    Return MyBase.PreInit
  End Function

#End Region

#Region "Init"
  '''--------------------------------------------------------------------
  ''' <exclude />
  ''' <remarks>Trace Ok</remarks>
  Public Overrides Function Init() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
    Dim oFileInfos As FileInfos
    Try

      'copie du modèle et renommage
      Dim oFolderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
      ' The pair of resource names makes the copy rename the template on its way into the working
      ' folder, and Open then builds its path from the same destination name.
      oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

      oFolderInfos.FileInfosList.Add(oFileInfos)

      ' The copy must finish before Open, because Open expects the renamed file to exist in the
      ' working folder.
      FileSystem.FileCopy(oFolderInfos)


      'ouverture de la maquette
      Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

      ' The document is activated before ManageInitialView, which receives only the paths and no
      ' document reference.
      Me.document.Activate()

      'ajustement de la Vue courante et du zoom
      My.Component.Init.ManageInitialView(Me.Paths)

      'sauvegardes des paramètres du document pour le testcomplete
      My.Component.Init.SaveParamDocument(Me.userParameters)

      'executer 9_CFT de Init 
      My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

    Catch oExc As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw

    Catch ex As Exception
      Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
      oExc.ErrorNumber = enuExceptionNumber.AU3x8302_Init_Error
      Trace.TraceError("Error : " & oExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "Init")
      Throw oExc
    Finally
      ' The Finally block clears the local reference on both the success path and the failure
      ' path.
      oFileInfos = Nothing
    End Try

    TraceHelp.FinTrace(Me.GetType.ToString, "Init")
    Return MyBase.Init
  End Function


#End Region

#Region "InitComplete"
#End Region

#Region "TestComplete"
  '''----------------------------------------------------
  ''' <exclude/>
  ''' <remarks><para>Trace Ok V6 15/03/16</para></remarks>
  Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
    Try

      Dim oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

      ' A non-Ok state ends the phase. If that state is None, the files in the working and source
      ' folders are closed first, and a failed close returns its own state instead.
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
          'Fermeture de tous les documents dans les répertoires \work et \ dans jalralor
          Dim oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)
          If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Return oCloseReadyState
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

      'restauration des paramètres document
      My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

      'fermeture du document EL_*.*
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)
      ' The working file at index 1 is closed first. If CloseOtherFiles fails, the phase stops
      ' before the user parameters are restored or the folders are cleared.
      oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

      'Restauration des paramètres de l'utilisateur
      My.Component.TestComplete.RestoreUserParameters(Me.userParameters)


      'Fermeture de tous les documents dans les répertoires \work et \ dans jalralor
      oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources, False), Me.Resources)

      ' A failure to close the folder files is returned before the final tasks run.
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If


      'executer 9_CFT de TestComplete
      oReadyState = My.Component.TestComplete.FinalTasks(Me.Resources)
      ' A non-Ok state from the final tasks is passed to the caller in place of the base result.
      If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return oReadyState
      End If

    Catch oExc As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw

    Catch ex As Exception
      Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
      oExc.ErrorNumber = enuExceptionNumber.AU3x8302_TestComplete_Error
      Trace.TraceError("Error : " & oExc.ToString)
      TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
      Throw oExc
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
    ' This is reached only when every close and restore step returned Ok.
    Return MyBase.TestComplete
  End Function
#End Region

#End Region

  ''' <summary>
  ''' Walks the characters once and counts exact, case-sensitive Char matches. For example, "a-b-c"
  ''' with '-' gives 2, and an empty string gives 0. A Nothing text makes ToCharArray throw, and
  ''' that error is wrapped with this method's error number.
  ''' </summary>
  Private Function countCharInText(ByVal text As String, ByVal character As Char) As Integer
    Dim valueReturn As Integer = 0
    Dim chbkText As Char() = {}

    TraceHelp.DebutTrace(Me.GetType.ToString, "countCharInText")
    Try

      For Each char1 As Char In text.ToCharArray
        If char1 = character Then
          valueReturn += 1
        End If
      Next

      ' The trace records the computed count before it is returned.
      TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText", valueReturn.ToString)
      Return valueReturn

    Catch oWinExc As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
      Throw

    Catch oExc As Exception
      Dim oWinExc As WindowsApplicationException

      oWinExc = New WindowsApplicationException("Une erreur est survenue durant le comptage du nombre de caractère dans un texte", oExc)
      oWinExc.ErrorNumber = enuExceptionNumber.AU3x8302_countCharInText_Error

      Trace.TraceError("Error : " & oWinExc.ToString)

      TraceHelp.FinTrace(Me.GetType.ToString, "countCharInText")
      Throw oWinExc
    End Try
  End Function


#Region "Enumeration"
  ''' <summary>
  ''' Only the first member has an explicit value and each later member adds one, so
  ''' TestComplete_Error is 74521513 and countCharInText_Error is 74521514.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU3x8302_PreInit_Error = 74521508
    AU3x8302_Init_Error
    AU3x8302_InitComplete_Error
    AU3x8302_PreTest_Error
    AU3x8302_Test_Error
    AU3x8302_TestComplete_Error
    AU3x8302_countCharInText_Error
  End Enum
#End Region
End Class
