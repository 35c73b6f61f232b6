' Drives one HTML-based assigned unit through the lifecycle phases the base model defines, and
' each overridden method wraps its work in paired start and end traces. PreInit checks that the
' unit's HTML page exists under the animated-units URI and opens the HTML container. Init copies
' the unit's archive from the source Anims folder into a per-reference subfolder of the working
' folder, extracts it, and points the container at the page PreInit checked. Test scores the run
' from variables read off the embedded flash object, and TestComplete closes windows, empties the
' working folder and closes the container. Every phase rethrows WindowsApplicationException
' unchanged and wraps any other exception with that phase's own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.IO
Imports System.Windows.Forms


Friend Class AU3x899002
    Inherits AssignedUnitModel


#Region "Fields"

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive in call order. Each phase's generic catch
    ''' stamps its own value on the wrapping exception, so a logged error identifies the phase that
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32

#Region "Enumération des erreurs de l'AU"

        AU3x899002_PreInit_Error = 74522325
        AU3x899002_Init_Error = 74522326
        AU3x899002_InitComplete_Error = 74522327
        AU3x899002_PreTest_Error = 74522328
        AU3x899002_Test_Error = 74522329
        AU3x899002_TestComplete_Error = 74522330

#End Region

    End Enum

#End Region

#Region "Override Properties"

    '#######################################################################
    '###
    '### Type
    '###
    '#######################################################################

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' The unit declares itself Html, and its phases drive the HTML container through
            ' My.Component.ApplicationManager.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property


#End Region

#Region "Properties"

    '#######################################################################
    '###
    '### GUID
    '###
    '#######################################################################

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    '#######################################################################
    '###
    '### PathsFolders
    '###
    '#######################################################################

    Protected Shadows Property Paths() As Word.Component.Paths
        Get
            ' Shadows hides the base member with one typed as Word.Component.Paths, so
            ' BaseAnimatedAusUri, SourceFilePath and WorkingFolder can be read here. Reads and
            ' writes go through the pioPaths field.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Word.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Overridable Methods"

    '#######################################################################
    '###
    '### PreInit
    '###
    '#######################################################################

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim poRs As AssignedUnit.ReadyState
        Dim poToolbox As New Word.AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreInit")

        Try

            ' The page URI is BaseAnimatedAusUri joined with the reference value and the container
            ' file name, for example base/R/page for reference R. Init rebuilds the same URI for
            ' SetContentPath, so the keys used in both places must stay in step.
            poRs = My.Component.PreInit.IsHtmlFileExist(poToolbox.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                               New String() {Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                               Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)

            ' A non-Ok state, such as a missing page, is handed back as is. In that case the
            ' container is not opened and the base PreInit does not run.
            If poRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
                Return poRs
            End If

            ' Opens the container under the unit's title. Init later calls SetContentPath on
            ' ApplicationManager.HtmlContainer, so this step must have run first.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException
            ' Exceptions that already carry an error number pass through unchanged, so the generic
            ' handler below never rewraps them or overwrites their number.
            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this phase's number and logged through Trace
            ' before being rethrown. The same pattern repeats in every phase below.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - " & _
                                                        "initialisation de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
            Throw wae

        End Try

        ' FinTrace is called on each exit path, so every DebutTrace is closed whether the phase
        ' returns early, throws or completes.
        TraceHelp.FinTrace(MyBase.GetType().ToString, "PreInit")
        ' Reaching this point means the page exists and the container is open, and the base result
        ' becomes the phase's result.
        Return MyBase.PreInit()

    End Function

    '#######################################################################
    '###
    '### Init
    '###
    '#######################################################################

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim poCopySourceToDestination As Client.Plugin.Base.Component.FolderInfos
        Dim loList As Client.Plugin.Base.Component.FileInfos
        Dim poToolbox As New Word.AssignedUnits.Tools.Common

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "Init")

        ' The destination is WorkingFolder\<Var_MES_Reference>, a subfolder of the folder
        ' TestComplete later empties. The archive is extracted from the source folder path into
        ' that subfolder.
        Try

            '- Initialisation des variables de travail
            poCopySourceToDestination = New Client.Plugin.Base.Component.FolderInfos

            '- Définition du répertoire source à copier dans le répertoire de travail
            poCopySourceToDestination.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")

            '- Définition du répertoire de travail
            poCopySourceToDestination.DestinationFolder = Path.Combine(Me.Paths.WorkingFolder(Me.Resources), _
                                                                       Me.Resources.GetStringValue("Var_MES_Reference"))

            '- Déinition du fichier source à copier
            loList = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                             Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one source/destination name pair is queued, so FileCopy handles just that
            ' single file.
            poCopySourceToDestination.FileInfosList.Add(loList)

            '- Recopie du fichier dans le répertoire de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(poCopySourceToDestination)

            '- Dezippage du fichier dans le répertoire de travail
            Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(poCopySourceToDestination.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), _
                                             poCopySourceToDestination.DestinationFolder, True)

            ' PreInit checked this file under the same GetBaseStringValue key, so the viewer
            ' points at the file that was checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(poToolbox.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                               New String() {Me.Resources.GetStringValue("Var_MES_Reference"), _
                                               Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                        "d'initialisation de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_Init_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
            Throw wae

        Finally
            ' Runs on every path out of the Try, including both rethrows; the locals are not used
            ' after this.
            poCopySourceToDestination = Nothing
            loList = Nothing
            poToolbox = Nothing

        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "Init")
        ' Init's outcome is the base result, because any copy or extraction failure has already
        ' left through an exception.
        Return MyBase.Init()

    End Function

    '#######################################################################
    '###
    '### InitComplete
    '###
    '#######################################################################

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Adds nothing beyond paired traces and the shared exception handling around the base
        ' InitComplete result.
        TraceHelp.DebutTrace(MyBase.GetType().ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase " & _
                                                        "d'initialisation de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    '#######################################################################
    '###
    '### PreTest
    '###
    '#######################################################################

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Like InitComplete, this phase only traces around the base PreTest result.
        TraceHelp.DebutTrace(MyBase.GetType().ToString, "PreTest")

        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la " & _
                                                        "phase de pré-test de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
            Throw wae

        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    '#######################################################################
    '###
    '### Test
    '###
    '#######################################################################

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "Test")

        Try

            ' A fresh Result replaces whatever the caller passed in through ByRef, so the caller
            ' receives an object filled by this run.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result

            ' CBool of the flash variable Bravo gives the only two possible scores: true yields
            ' 100, and anything converting to False yields 0. A value CBool cannot convert throws
            ' and ends as a Test error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                                                                               "GetVariable", "Bravo")) = True, 100, 0)
            ' NoCheck is read only when the score is not 100: it only chooses between the A and
            ' B messages when the score is 0.
            Dim pbNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                                                                                         "GetVariable", "NoCheck"))

            Dim psItemDisplayed As String
            ' Example: Bravo true gives 100 and the Html_WellDone_MES message built with
            ' ItemsChecked. Bravo false with NoCheck true gives 0 and the A message built from the
            ' HTML-encoded ItemsNotChecked; with NoCheck false, it gives the B message.
            If result.Score = 100 Then
                ' ToString on the returned value throws if the flash object returns Nothing, and
                ' that exception is wrapped as a Test error.
                psItemDisplayed = CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                           "GetVariable", "ItemsChecked"), Object).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), psItemDisplayed)
            Else

                psItemDisplayed = CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", _
                        "GetVariable", "ItemsNotChecked"), Object).ToString()
                If pbNoCheck = True Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"),
                                                                      My.Component.Test.HtmlEncode(psItemDisplayed))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"),
                                                                      My.Component.Test.HtmlEncode(psItemDisplayed))
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la " & _
                                                        "phase du test de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_Test_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "Test")
            Throw wae

        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "Test", "Ok")
        ' Ok is returned whatever the score, since pass or fail travels only in result. The base
        ' Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    '#######################################################################
    '###
    '### TestComplete
    '###
    '#######################################################################

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim poMessage As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(MyBase.GetType().ToString, "TestComplete")

        Try

            ' The explorer window is closed before the working folder is emptied, and the
            ' container is closed only after emptying succeeds.
            My.Component.TestComplete.CloseExplorerWindow(Me.Resources)

            Try
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
            Catch ex As Exception
                ' If emptying fails for any reason, the exception is swallowed and the phase
                ' returns ShowDialogAndWaitForManualAction with this warning box. The container
                ' stays open and base TestComplete is skipped, leaving the host to act on the
                ' dialog.
                poMessage.Message = Me.Resources.GetStringValue("General_Message_AP")
                poMessage.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                poMessage.Buttons = MessageBoxButtons.OK
                poMessage.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, poMessage)
            End Try

            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la " & _
                                                        "phase du testcomplete de la classe : " & MyBase.GetType().ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x899002_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString, "TestComplete")
        ' Base TestComplete runs only after the folder was emptied and the container closed.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
