' Grades one Word exercise by checking an AutoText building block in the attached template of a
' working document, through the lifecycle inherited from AssignedUnitModel. PreInit validates the
' application, empties a folder, runs common tasks and saves the user's Word settings into
' userParameters. InitComplete saves the active document and sets the file list. PreTest confirms
' the working file and template are present. Test opens the working file hidden and scores 0 or
' 100. TestComplete restores the saved settings and closes and collects files, so it relies on
' PreInit having filled userParameters first.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

Friend Class AU3x8701
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit and read twice by TestComplete, once for the document properties and once
    ''' for the user settings; if TestComplete runs without a prior PreInit on this instance, it
    ''' passes Nothing to both restore calls.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Set only inside Test, to the hidden copy of the working file; the Finally block in Test
    ''' drops the reference on every exit.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document
#Region "Cosntructeur"

    Public Sub New()
        MyBase.New()
        document = Nothing
    End Sub

#End Region

#Region "Propri&Eacute;t&Eacute;s Fonctionnelles"
#Region "Properties from Abstract Class"

    Public Overloads Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited pioPaths field, so the base class and this class share one Paths object.
    ''' </summary>
    Protected Overloads Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#End Region

#Region "M&eacute;thodes Fonctionnelles"
#Region "Methods from Abstract Class"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' A non-Ok state from the validity check is returned as is, before any folder is
            ' emptied or any user setting is saved.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If
            ' The folder is emptied before the common tasks run and before the user's settings are
            ' saved.
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)
            ' 2. Gestion des param&Eacute;trages utilisateur de Word
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged so
            ' their own error number survives; only other exceptions are wrapped below with this
            ' method's number from enuExceptionNumber and logged.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString), ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base result is what the caller sees.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Word raises an error when ActiveDocument is read with no document open, hence the
            ' count guard. After the save, ListOfFiles is replaced with destination names 1 and 3
            ' only, not name 2, which PreTest treats as the template.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            ' Ajoute des fichiers &Eacute;diteurs II
            My.Component.ApplicationManager.ListOfFiles = New List(Of String) From {Resources.GetStringValue("File_DestinationName_1"), Resources.GetStringValue("File_DestinationName_3")}

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' 1. Ex&eacute;cution des v&eacute;rifications liees a la classe
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Word is activated before the open-document check and the presence checks, which both
            ' go through the same application object.
            My.Component.ApplicationManager.Activate()

            ' The presence check on disk is skipped when Word already has the working file open
            ' under its full path. The comparison in IsDocumentOpened runs on the open document's
            ' path after the path helpers process it, so the path built here must be in that same
            ' form.
            If Not IsDocumentOpened(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))) Then
                oReadyState = My.Component.PreTest.hasDocument(Paths.WorkingFolder(Resources), Resources.GetStringValue("File_DestinationName_1"), Resources)
                If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return oReadyState
                End If
            End If
            ' 5. Verification de la pr&eacute;sence du th&egrave;me
            oReadyState = My.Component.PreTest.hasTemplate(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"), Resources)
            ' The template (destination name 2) is looked up under Paths(Resources), not under the
            ' working folder that was used for name 1.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every graded outcome returns an Ok state; pass or fail is carried only by result.Score (0 or
    ''' 100) and result.Message. The caller's result is replaced by a new instance at the start.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oBuildingBlockEntry As Microsoft.Office.Interop.Word.BuildingBlock = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New AssignedUnit.Result
        Try
            ' Here the match is by document name only, not full path. If a document with the
            ' destination file name is already open in Word, the test stops with score 0 and the
            ' SRF message without opening anything.
            If IsDocumentOpened(Resources.GetStringValue("File_DestinationName_1"), False) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Opened hidden so the grading is not visible to the user; every branch below
                ' closes it with Close(False), so nothing the grader touches is saved.
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Visible:=False)
                ' Nothing here means no entry in the attached template matched both the type name
                ' and the entry id, which gives message A.
                oBuildingBlockEntry = GetBuildingBlockEntry(document, Resources)
                If oBuildingBlockEntry Is Nothing Then
                    document.Close(False)
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' The value passes if, ignoring case, it equals the expected name either alone
                    ' or followed by a carriage return (Chr 13). With a name resource of "abc",
                    ' both "ABC" and "abc"+CR pass this step; "abcd" gives message C. VB's And
                    ' evaluates both sides.
                    If oBuildingBlockEntry.Value.ToLower() <> Resources.GetStringValue("Var_AutoTextName").ToLower() And oBuildingBlockEntry.Value.ToLower() <> Resources.GetStringValue("Var_AutoTextName").ToLower() & Convert.ToChar(13) Then
                        document.Close(False)
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        ' The category name is compared case-insensitively with Var_CategorieName;
                        ' a mismatch gives message D.
                        If oBuildingBlockEntry.Category.Name.ToLower() <> Resources.GetStringValue("Var_CategorieName").ToLower() Then
                            document.Close(False)
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_D")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        Else
                            ' A value that passed step C only because of the trailing carriage
                            ' return is rejected here. In the example above, "abc"+CR reaches
                            ' message B, and so does any entry whose insert option is not
                            ' wdInsertContent. Only "abc" with wdInsertContent goes on to score
                            ' 100.
                            If oBuildingBlockEntry.InsertOptions <> Microsoft.Office.Interop.Word.WdDocPartInsertOptions.wdInsertContent Or oBuildingBlockEntry.Value.ToLower() = Resources.GetStringValue("Var_AutoTextName").ToLower() & Convert.ToChar(13) Then
                                document.Close(False)
                                result.Score = 0
                                result.Message = Resources.GetStringValue("Html_Response_B")
                                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                            Else
                                ' The success path also closes without saving, then falls through
                                ' to the Ok return after the Try block.
                                document.Close(False)
                                result.Score = 100
                                result.Message = Resources.HtmlWellDone
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw err
        Finally
            ' Runs on every return and on every exception, so the field never keeps a document
            ' between calls.
            document = Nothing
            oBuildingBlockEntry = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim oReadyState As AssignedUnit.ReadyState

            ' On Ok, the cleanup order is: restore document properties, close the working file,
            ' close the other files, restore user settings, collect files from the folders, then
            ' run the final tasks. Each step that reports a non-Ok state stops the sequence at
            ' that step.
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers the folder close and collection, so files are not
                ' left open. If that step fails, its state is returned; otherwise the original
                ' None state is returned, as the comment below explains.
                If (oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim oReadystate2 As AssignedUnit.ReadyState
                    oReadystate2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
                    If oReadystate2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadystate2
                    End If
                    ' on retourne le message initial, car il est plus significatif.
                    ' on pourrait &Eacute;galement retourner le message suivant au m&ecirc;me niveau de d&Eacute;tail
                    Return oReadyState
                Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return oReadyState
                End If
            End If

            ' 1. Restauration des property & value
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' 2. Sauvegarde des documents
            My.Component.TestComplete.CloseWorkingFile(Resources, 3)

            ' on place ensuite les fichiers modifi&eacute;s
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure from CloseOtherFiles returns before RestoreUserParameters, so in that case
            ' the user's settings stay as the exercise left them.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If
            ' The user settings are restored only after the working file and the other files are
            ' closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' 6. copie des fichiers & images & fermeture des fichier(s) resultat(s)
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources), Resources)
            ' This is the same folder step used in the None branch above, here run on the normal
            ' path after the settings are restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The final tasks run last, after all the files have been handled.
            oReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim err As WindowsApplicationException
            err = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw err
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' Returns True on the first open document that matches. With bFullPath, the document's
    ''' FullName goes through formatLocalSkyDrivePath and then encodePath, and is compared with
    ''' sFileName ignoring case. Without bFullPath, only oDoc.Name is compared with plain =, without
    ''' the lowercasing. An empty Documents collection gives False.
    ''' </summary>
    Private Function IsDocumentOpened(sFileName As String, Optional bFullPath As Boolean = True) As Boolean
        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsDocumentOpened")
        Try
            For Each oDoc In My.Component.ApplicationManager.Application.Documents
                If bFullPath Then
                    If Paths.encodePath(Paths.formatLocalSkyDrivePath(oDoc.FullName, Resources)).ToLower() = sFileName.ToLower() Then
                        Return True
                    End If
                Else
                    If oDoc.Name = sFileName Then
                        Return True
                    End If
                End If
                oDoc = Nothing
            Next
            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Return False
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Throw
        Catch ex As Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la v&rification d'un document ouvert du point 701", ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_isDocumentOpened_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Throw err
        End Try
    End Function

    ''' <summary>
    ''' Searches only the building block entries of the document's attached template and returns the
    ''' first one whose type name matches Var_AutoTextField and whose entry name matches
    ''' Var_AutoTextId, both ignoring case. It returns Nothing when no entry matches.
    ''' </summary>
    Private Function GetBuildingBlockEntry(document As Microsoft.Office.Interop.Word.Document, oResources As V1.ResourceManager) As Microsoft.Office.Interop.Word.BuildingBlock
        Dim oBuildingBlock As Microsoft.Office.Interop.Word.BuildingBlock = Nothing
        Dim iCounter As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString(), "GetBuildingBlockEntry")
        Try
            ' Word collections are indexed from 1, so the loop runs from 1 to Count. A template
            ' with no entries skips the loop. DirectCast is needed because AttachedTemplate is
            ' typed as Object.
            For iCounter = 1 To DirectCast(document.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Count
                oBuildingBlock = DirectCast(document.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Item(iCounter)
                If oBuildingBlock.Type.Name.ToLower() = oResources.GetStringValue("Var_AutoTextField").ToLower() And oBuildingBlock.Name.ToLower() = oResources.GetStringValue("Var_AutoTextId").ToLower() Then
                    TraceHelp.FinTrace(Me.GetType.ToString(), "GetBuildingBlockEntry")
                    Return oBuildingBlock
                End If
            Next
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetBuildingBlockEntry")
            Return Nothing
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetBuildingBlockEntry")
            Throw
        Catch ex As System.Exception
            Dim err As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de l'insertion automatique du point 701", ex)
            err.ErrorNumber = enuExceptionNumber.AU3x8701_getBuildingBlockEntry_Error
            Trace.TraceError("Error : " & err.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "GetBuildingBlockEntry")
            Throw err
        End Try
    End Function
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Only the first member has an explicit value; each following member is one more. So
    ''' AU3x8701_PreInit_Error is 74521910, AU3x8701_Test_Error is 74521914 and
    ''' AU3x8701_isDocumentOpened_Error is 74521917, and reordering the members changes the numbers
    ''' that are reported.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8701_PreInit_Error = 74521910
        AU3x8701_Init_Error
        AU3x8701_InitComplete_Error
        AU3x8701_PreTest_Error
        AU3x8701_Test_Error
        AU3x8701_TestComplete_Error
        AU3x8701_getBuildingBlockEntry_Error
        AU3x8701_isDocumentOpened_Error
    End Enum

#End Region
End Class
