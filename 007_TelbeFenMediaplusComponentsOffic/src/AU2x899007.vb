' Runs one assigned unit that shows an HTML animation in the host's HTML container and turns the
' animation's own variables into a score and message. PreInit checks that the page exists under
' BaseAnimatedAusUri and starts the container. Init then copies and unpacks the animation archive
' and points that container at the same URL, so PreInit must have run first. Test reads values
' from the page, and TestComplete closes the window, empties the unit folder and closes the
' container. Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with its own error number, ending the trace on every exit path.
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Helper.AssignedUnitHelper
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Friend Class AU2x899007
    Inherits AssignedUnitModel


#Region " Declarations "
#Region " Enumerations "
    ''' <summary>
    ''' Error numbers set on the wrapped exception, one per lifecycle phase, so a caller can tell
    ''' from ErrorNumber alone which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x899007_preinit_error = 74532279
        AU2x899007_init_error = 74532280
        AU2x899007_initcomplete_error = 74532281
        AU2x899007_pretest_error = 74532282
        AU2x899007_test_error = 74532283
        AU2x899007_testcomplete_error = 74532284

    End Enum
#End Region
#Region " Variables "
    ''' <summary>
    ''' URL helper whose CombineUrl builds the page address, called with the same three parts in
    ''' PreInit's existence check and in Init's SetContentPath.
    ''' </summary>
    Private Common As New Tools.Common()
#End Region
#End Region

#Region " Accesseurs "


    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

            Return System.Guid.Empty
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Typed view over the base pioPaths field; the getter uses DirectCast, so if the field holds
    ''' another type, reading Paths throws InvalidCastException, which the phase methods wrap like
    ''' any other error.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the existence check's state unchanged when it is not Ok, without starting the
    ''' container or calling the base; otherwise it starts the container and returns the base
    ''' PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Mise en place du trace 
        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        'Déclaration du résultat de la méthode à retrouné
        Dim oResult As AssignedUnit.ReadyState

        Try
            'charger le fichier html et visualiser son contenu
            oResult = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' The trace is ended here because this early return skips the FinTrace placed after
            ' the Try block.
            If oResult.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oResult
            End If
            ' Lance le HTMLContaier qui affiche le fichier pointé par l’URI contenues dans le fichier ressourceManager.xml
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Throw without an argument keeps the original stack trace and error number of an
            ' exception that is already wrapped.
            Throw

        Catch oEx As Exception
            ' Any other failure is wrapped with the original as inner exception, logged and given
            ' the preinit error number before being thrown.
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_preinit_error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oNewEx

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached after a successful check and container start; the base result, not the check's
        ' Ok state, is what the caller receives.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the archive named by File_SourceName_1 from the Anims folder under SourceFilePath
    ''' into the Var_MES_Reference subfolder of Paths(Resources), saving it as
    ''' File_DestinationName_1, then unpacks it there.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        'Mise en place du trace 
        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Try

            '1) recopie html fichiers
            oFolderInfos = New FolderInfos()

            oFolderInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            ' This per-resource folder is the one TestComplete later empties with
            ' EmptyTheFolder(Paths(Resources)).
            oFolderInfos.DestinationFolder = Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One file entry is queued; FileCopy copies it, and ExtractFile then unpacks the
            ' archive from the source folder, not from the copied file, into the destination
            ' folder.
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' on copie le Zip et on extrait la source

            FileSystem.FileCopy(oFolderInfos)
            'décompresser le fichier "html" qu’on a copié sinon ca marche pas 
            ' Décompresser le fichier ZIP
            FileSystem.ExtractFile(IO.Path.Combine(oFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oFolderInfos.DestinationFolder)

            ' Needs the container created by InitHtmlContainer in PreInit; the URL matches the one
            ' PreInit checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_init_error
            Trace.TraceError("Error : {0}", oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oNewEx

        Finally
            ' Runs on success and on every rethrow, so both locals are cleared on every path.
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' The only work in this phase is setting testSave to False before the base
            ' InitComplete runs.
            My.Component.InitComplete.testSave = False

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_initcomplete_error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oNewEx

        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The Try block is empty, so this phase only traces and returns the base PreTest result.
        Try


        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_pretest_error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oNewEx


        End Try
        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The caller's result is replaced by a new Result object through ByRef. Score comes from CBool
    ''' of the page variable Bravo: "True" gives 100 and "False" gives 0, while a value CBool cannot
    ''' convert throws InvalidCastException, wrapped with the test error number.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

            'Est ce que le client à réussi ou non le test ?
            'Recupérer la valeur du booléen dans l'animation
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})) = True, 100, 0)

            ' NoCheck is read only when the score is not 100, since only the failure branch
            ' uses it, to choose between responses A and B.
            Dim bNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"NoCheck"}))
            Dim oStr As String

            ' On success the message lists ItemsChecked as returned; on failure ItemsNotChecked is
            ' HTML-encoded before it is put in the message.
            If result.Score = 100 Then
                ' ToString is called on the returned value directly, so a Nothing result throws
                ' NullReferenceException, which is wrapped as a test error.
                oStr = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems((Resources.GetBaseStringValue("Html_WellDone_MES")), oStr)
            Else

                oStr = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsNotChecked"}).ToString
                ' Example: with a score of 0 and NoCheck True the message uses
                ' Html_Response_A_MES; with NoCheck False it uses Html_Response_B_MES.
                If (bNoCheck = True) Then

                    result.Message = My.Component.Test.CreateMESItems((Resources.GetBaseStringValue("Html_Response_A_MES")), My.Component.Test.HtmlEncode(oStr))
                Else

                    result.Message = My.Component.Test.CreateMESItems((Resources.GetBaseStringValue("Html_Response_B_MES")), My.Component.Test.HtmlEncode(oStr))
                End If


            End If


        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_test_error
            Trace.TraceError("Error : " & oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oNewEx

        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Returns Ok whatever the score, so a failed test shows only in result.Score and
        ' result.Message; the base Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The message box content is prepared up front and filled only if cleanup fails.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oMsgContent As New MessageBoxContent()

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' A failure while closing the window or emptying the folder is not wrapped or
            ' rethrown; it returns ShowDialogAndWaitForManualAction with a warning box and skips
            ' CloseHtmlContainer and the base TestComplete.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                FileSystem.EmptyTheFolder(Paths(Resources))
            Catch oEx As Exception

                'Construction du message box contenant 
                'l'erreur à l'attention de la personne qui apppelle ce module 
                oMsgContent.Message = Resources.GetStringValue("General_Message_AP")
                oMsgContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                oMsgContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                oMsgContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, oMsgContent)

            End Try
            ' The container is closed only after both cleanup steps have succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oEx As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch oEx As Exception
            Dim oNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), oEx)
            oNewEx.ErrorNumber = enuExceptionNumber.AU2x899007_testcomplete_error
            Trace.TraceError("Error : {0}", oNewEx.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oNewEx

        End Try


        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only when cleanup and closing the container both succeeded.
        Return MyBase.TestComplete()
    End Function


End Class
