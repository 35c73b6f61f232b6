' Runs one HTML/Flash exercise through the assigned-unit lifecycle. PreInit checks that the page
' exists and creates the HTML container. Init copies and extracts the animation files and loads
' the page into that container. Test reads Flash variables to set the score and message, and
' TestComplete cleans the working folder and closes the container. Each phase depends on the one
' before it, and each wraps unexpected errors in a WindowsApplicationException carrying its own
' error number before rethrowing.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports System.IO
Imports System.Windows.Forms


Friend Class AU2x699002
    Inherits AssignedUnitModel

#Region " Enumérations "
    ' Exception numbers.
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Numbers are consecutive from 22493224, one per phase, so Init_Error is 22493225 and
        ''' TestComplete_Error is 22493229; inserting a member shifts every later number.
        ''' </summary>
        AU2x699002_PreInit_Error = 22493224
        AU2x699002_Init_Error
        AU2x699002_InitComplete_Error
        AU2x699002_PreTest_Error
        AU2x699002_Test_Error
        AU2x699002_TestComplete_Error
    End Enum
#End Region

#Region " Variables "
    'Tool 
    Private Common As New Tools.Common
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Reported as Html so callers treat this unit as one hosted in the HTML container rather than
    ''' in a presentation.
    ''' </summary>
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; the setter writes that same field, so the base
    ''' class sees the value too, and the getter's CType throws InvalidCastException if the field
    ''' holds another Paths type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Declaration de la procedure PreInit "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(PreInit))
        Try
            ' URL is BaseAnimatedAusUri, then the Var_MES_Reference folder, then the container
            ' file name; Init rebuilds the same URL, so both must change together.
            Dim filePath As String = Common.CombineUrl(
                Paths.BaseAnimatedAusUri,
                {Resources.GetStringValue("Var_MES_Reference"),
                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")})

            ' When the file check is not Ok, its status is returned as is, so the container is
            ' never created and base PreInit is skipped.
            Dim mReady As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(filePath, Resources)
            If mReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return mReady
            Else
                ' The container is created only after the page is found; Init and Test both use
                ' ApplicationManager.HtmlContainer and rely on this having run.
                ApplicationManager.InitHtmlContainer(Resources.Title)
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace([GetType].ToString(), NameOf(PreInit))
            Throw
        Catch ex As Exception
            ' Any non-application error is wrapped with the PreInit number; a
            ' WindowsApplicationException from the calls above passes through unchanged in the
            ' previous Catch.
            Dim newex As New WindowsApplicationException($"Une erreur est survenue durant la phase de pré - initialisation de la classe : {[GetType].ToString()}", ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x699002_PreInit_Error
            Trace.TraceError("Error : " & newex.ToString())
            Tracehelp.FinTrace([GetType].ToString(), NameOf(PreInit))
            Throw newex
        End Try
        Tracehelp.FinTrace([GetType].ToString(), NameOf(PreInit))
        ' On success the result is whatever the base PreInit returns.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Declaration de la procedure Init "

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(Init))
        Dim fi As FileInfos
        Dim fis As FolderInfos
        Try
            ' The destination is a subfolder of the working folder named by the same
            ' Var_MES_Reference value used as a URL segment in PreInit.
            fis = New FolderInfos With {
                .SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims"),
                .DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources),
              Resources.GetStringValue("Var_MES_Reference"))
            }

            ' Exactly one source/destination pair is registered, taken from the File_SourceName_1
            ' and File_DestinationName_1 resources.
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                    Resources.GetStringValue("File_DestinationName_1"))

            fis.FileInfosList.Add(fi)

            ' Copies the listed files from the Anims folder into the destination folder.
            FileSystem.FileCopy(fis, False)
            ' Extraction reads the file from the source folder, not the copy, and unpacks it into
            ' the destination folder.
            FileSystem.ExtractFile(Path.Combine(fis.SourceFolder, Resources.GetStringValue("File_SourceName_1")), fis.DestinationFolder, True)

            ' Loads the page into the container, using the same URL built in PreInit.
            ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(
                                Paths.BaseAnimatedAusUri,
                                {Resources.GetStringValue("Var_MES_Reference"),
                                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace([GetType].ToString(), NameOf(Init))
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString(), ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x699002_Init_Error
            Trace.TraceError("Error : " & newex.ToString())
            Tracehelp.FinTrace([GetType].ToString(), NameOf(Init))
            Throw newex
        Finally
            ' Runs on success and on failure, releasing both helper objects before the final trace
            ' or the rethrow.
            fis = Nothing
            fi = Nothing
        End Try

        Tracehelp.FinTrace([GetType].ToString(), NameOf(Init))
        Return MyBase.Init()
    End Function

#End Region

#Region " Declaration de la procedure InitComplete "

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(InitComplete))
        Try
            ' Per the inline note, resetting this shared flag enables the Verify button for the
            ' new attempt.
            My.Component.InitComplete.testSave = False 'Activation du bouton vérifier
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace([GetType].ToString(), NameOf(InitComplete))
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & [GetType].ToString(), ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x699002_InitComplete_Error
            Trace.TraceError("Error : " & newex.ToString())
            Tracehelp.FinTrace([GetType].ToString(), NameOf(InitComplete))
            Throw newex
        End Try

        Tracehelp.FinTrace([GetType].ToString(), NameOf(InitComplete))
        Return MyBase.InitComplete
    End Function

#End Region

#Region " Declaration de la procedure pretest "

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and returns the base PreTest result; its
    ''' error number is used only if code is added here.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(PreTest))
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace([GetType].ToString(), NameOf(PreTest))
            Throw
        Catch ex As Exception
            Dim newex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & [GetType].ToString(), ex)
            newex.ErrorNumber = enuExceptionNumber.AU2x699002_PreTest_Error
            Trace.TraceError("Error : " & newex.ToString())
            Tracehelp.FinTrace([GetType].ToString(), NameOf(PreTest))
            Throw newex
        End Try

        Tracehelp.FinTrace([GetType].ToString(), NameOf(PreTest))
        Return MyBase.PreTest
    End Function

#End Region

#Region " Declaration de la procedure Test "

    'Gère le résultat du test
    'Passe les X items en HTML comme bien répondus dans le CDATA de traitement de réussite du XML de la page
    'Passe tous les items en HTML comme réponse ou non du U0L U0QCM dans la colonne réponse du tableau
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(Test))
        Try
            'Verifier si toutes les cases sont toutes correctes
            'Sinon ajouter une zone (colonne réponse du tableau) qui dit  "vous avez repondu de cette facon ."
            result = New AssignedUnit.Result
            ' Score is all or nothing: 100 when the Flash variable Bravo converts to True,
            ' otherwise 0. A value that CBool cannot convert throws and is reported with the Test
            ' error number.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")),
                100, 0)

            'Verify whether an exercise must be performed or not.
            Dim testNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(ApplicationManager.HtmlContainer.InvokeMember("flash",
                                                                                                                           "GetVariable",
                                                                                                                           "NoCheck"))
            ' testNoCheck is computed just above; because of AndAlso, NoCheck is read from Flash
            ' only when the score is not 100.
            Dim itemsChecked As String
            ' Example: Bravo True gives score 100 and the WellDone template filled with
            ' ItemsChecked as returned. Bravo False with NoCheck True uses Response_A, and with
            ' NoCheck False uses Response_B; both are filled with ItemsNotChecked after
            ' HtmlEncode.
            If result.Score = 100 Then
                itemsChecked = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), itemsChecked)
            Else
                ' Only the failure lists pass through HtmlEncode before being inserted into the
                ' message.
                Dim itemsNotChecked As String = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                If testNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"),
                                                             My.Component.Test.HtmlEncode(itemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"),
                                                             My.Component.Test.HtmlEncode(itemsNotChecked))
                End If
            End If
        Catch ex As WindowsApplicationException
            'Re-Throw the error created.
            Tracehelp.FinTrace([GetType].ToString(), NameOf(Test))
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " &
                                    [GetType].ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699002_Test_Error
            'Create the content the error.
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace([GetType].ToString(), NameOf(Test))
            'Throw the new error created.
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType].ToString(), NameOf(Test), "Ok")
        ' Returns Ok directly instead of the base Test result, so the base Test is never reached
        ' from here.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " Declaration de la procedure TestComplete "

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim message As New MessageBoxContent()
        Tracehelp.DebutTrace([GetType].ToString(), NameOf(TestComplete))
        Try
            ' The inner Catch takes every exception from the cleanup, WindowsApplicationException
            ' included, so cleanup failures never reach the outer handlers.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch ex As Exception
                With message
                    .Message = Resources.GetStringValue("General_Message_AP")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Tracehelp.FinTrace([GetType].ToString(), NameOf(TestComplete), "ShowDialogAndWaitForManualAction")
                ' When cleanup fails, the unit asks for a warning dialog and manual action. The
                ' container stays open and base TestComplete is not called.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, message)
            End Try

            ' The container is closed only after the window and working folder were cleaned
            ' without error.
            ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace([GetType].ToString(), NameOf(TestComplete))
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " &
                                                         [GetType].ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699002_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType].ToString(), NameOf(TestComplete))
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType].ToString(), NameOf(TestComplete))
        ' After a complete cleanup the result is the base TestComplete status.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
