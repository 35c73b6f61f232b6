' Runs one Word exercise through the plugin's phases: PreInit checks the application, empties a
' folder, runs common preparations and saves user parameters, and Init copies the source file into
' the working folder and opens it. PreTest confirms the opened document is still usable, Test
' scores the answer from Word's user name and initials, and TestComplete restores settings and
' closes files. The document and userParameters fields carry state between phases, so the phases
' must run in that order. Each phase lets WindowsApplicationException pass through unchanged and
' wraps any other exception with a phase-specific number. A phase returns the base class result
' only when it finishes without an early return.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8314
  Inherits AssignedUnitModel

  Public Overrides ReadOnly Property Guid As Guid
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Error numbers set on the wrapping WindowsApplicationException, one consecutive value per
  ''' phase, so a logged number shows which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber
    AU3x8314_PreInit_Error = 74521590
    AU3x8314_Init_Error = 74521591
    AU3x8314_InitComplete_Error = 74521592
    AU3x8314_PreTest_Error = 74521593
    AU3x8314_Test_Error = 74521594
    AU3x8314_TestComplete_Error = 74521595
  End Enum

#Region "Variables globales"
  ''' <summary>
  ''' Filled at the end of PreInit and used by Init and TestComplete; if PreInit returns early, it
  ''' stays Nothing.
  ''' </summary>
  Dim userParameters As UserParameters
  ''' <summary>
  ''' Set when Init opens the working copy, passed to the PreTest checks, and cleared in Test's
  ''' Finally block.
  ''' </summary>
  Dim document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Propriétés Héritées - Masqués"
  ''' <summary>
  ''' Shadows the inherited property so callers get the Word-specific Paths type; DirectCast throws
  ''' InvalidCastException if the stored object is of another type, and a phase then reports it as
  ''' its wrapped error.
  ''' </summary>
  Protected Shadows Property Paths() As Paths
    Get
      Return DirectCast(MyBase.pioPaths, Paths)
    End Get
    Set(ByVal value As Paths)
      MyBase.pioPaths = value
    End Set
  End Property
#End Region

  Public Overrides Function PreInit() As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "PreInit")

    Try
      ' A non-Ok state is returned unchanged, skipping the folder emptying and the parameter
      ' snapshot.
      Dim res As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreInit")
        Return res
      End If

      ' Empties the folder given by Paths(Resources, False), the same folder TestComplete later
      ' passes to CloseAllFilesInJalralorFolders.
      FileSystem.EmptyTheFolder(Paths(Resources, False))

      Dim applicationProcessName As String = Resources.ApplicationProcessName
      My.Component.PreInit.CommonTasks(applicationProcessName, Resources, Nothing)

      ' Snapshot taken after the common tasks; Init writes it into the document and TestComplete
      ' restores from it.
      userParameters = My.Component.PreInit.SaveUserParameters(Resources)

    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      ' Already carries its own error number, so only the trace is closed and the exception is
      ' rethrown with its stack kept.
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw
    Catch ex As Exception
      ' Any other exception is wrapped with the phase message and kept as the inner exception.
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_PreInit_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
      Throw Err
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreInit")
    ' Reached only when every step succeeded; the caller receives the base class result.
    Return MyBase.PreInit()
  End Function

  Public Overrides Function Init() As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "Init")

    Dim fic As FileInfos
    Try
      ' Duplication du fichier source
      Dim Folder As New FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Me.Resources)}
      ' The file named by File_SourceName_1 is copied into the working folder under the name
      ' File_DestinationName_1.
      fic = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      Folder.FileInfosList.Add(fic)

      FileSystem.FileCopy(Folder)

      ' Ouverture fichier de travail
      document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      ' The opened path is built from the same destination name as the copy; activating it makes
      ' it the active document that PreTest later checks.
      document.Activate()

      My.Component.Init.ManageInitialView(Paths)

      ' Writes the snapshot saved in PreInit into the opened document's settings.
      My.Component.Init.SaveParamDocument(userParameters)

      My.Component.Init.FinalTasks(Resources, Paths)

    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw
    Catch ex As Exception
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_Init_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
      Throw Err
    Finally
      ' Runs whether Init succeeds or throws.
      fic = Nothing
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "Init")
    Return MyBase.Init()
  End Function

  Public Overrides Function InitComplete() As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "InitComplete")

    ' The Try block is empty, so this phase only traces and returns the base result.
    Try

    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw
    Catch ex As Exception
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_InitComplete_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
      Throw Err
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function

  Public Overrides Function PreTest() As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "PreTest")

    Try
      ' The checks run in order, and the first non-Ok state is returned at once without running
      ' the later checks.
      Dim res As ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
        Return res
      End If

      My.Component.ApplicationManager.Activate()

      ' Uses the same working file path that Init opened.
      res = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
        Return res
      End If

      res = My.Component.PreTest.IsDocumentActive(Resources, document)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
        Return res
      End If

      res = My.Component.PreTest.ViewIncorrect(Resources)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
        Return res
      End If

      ' The document must contain the bookmark "e01".
      res = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
        Return res
      End If

    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw
    Catch ex As Exception
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_PreTest_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
      Throw Err
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "PreTest")
    Return MyBase.PreTest()
  End Function

  Public Overrides Function Test(ByRef result As Result) As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "Test")

    ' Replaced before the Try block, so the caller holds a fresh Result even when an exception
    ' follows.
    result = New Result

    Try
      ' The lowercased user name must equal a fixed lowercase name; leading or trailing spaces are
      ' not trimmed. A mismatch scores 0, but the state is still Ok, because the score carries the
      ' verdict.
      If Not My.Component.ApplicationManager.Application.UserName.ToLower() = "paul martin" Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "Test", "Html_Response_SRF")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Checked only after the name matches, so a wrong name and wrong initials give the
      ' Html_Response_SRF message, never Html_Response_B.
      If Not My.Component.ApplicationManager.Application.UserInitials.ToUpper() = "PM" Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "Test", "Html_Response_B")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Reached only when both the name and the initials match.
      result.Score = 100
      result.Message = Resources.HtmlWellDone

    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw
    Catch ex As Exception
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_Test_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw Err
    Finally
      ' Also runs on the early Returns above, so after Test the document field is always Nothing.
      document = Nothing
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "Test", "Ok")
    ' Returns Ok directly rather than the base Test result.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
  End Function

  Public Overrides Function TestComplete() As ReadyState
    TraceHelp.DebutTrace(MyBase.[GetType]().ToString(), "TestComplete")

    Try
      Dim res As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        ' On None, the folders are still cleaned up; a failure there replaces the original state,
        ' otherwise the original non-Ok state is returned.
        If res.ReadyState = ReadyState.EnuReadyState.None Then
          Dim resClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
          If Not resClose.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
            Return resClose
          End If
        End If
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
        Return res
      End If

      ' Runs while the working file is still open; CloseWorkingFile follows right after.
      My.Component.TestComplete.RestoreParamDocument(userParameters)

      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      res = My.Component.TestComplete.CloseOtherFiles(Resources)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
        Return res
      End If

      ' The user settings saved in PreInit are restored only after the working file and the other
      ' files are closed.
      My.Component.TestComplete.RestoreUserParameters(userParameters)

      ' The same folder cleanup as the None path, run here on the normal path.
      res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
        Return res
      End If

      res = My.Component.TestComplete.FinalTasks(Resources)
      If Not res.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
        Return res
      End If
    Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
      ' Unlike the other phases, this path rethrows without closing the trace.
      Throw
    Catch ex As Exception
      Dim Err As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
      Err.ErrorNumber = enuExceptionNumber.AU3x8314_TestComplete_Error
      Trace.TraceError("Error : " & Err.ToString)
      TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
      Throw Err
    End Try

    TraceHelp.FinTrace(MyBase.[GetType]().ToString(), "TestComplete")
    ' Reached only when every step returned Ok.
    Return MyBase.TestComplete()
  End Function

End Class
