' Runs an HTML assigned unit whose page exposes a "flash" element, through the base model's
' phases. PreInit checks that the page exists at BaseAnimatedAusUri/reference/file name and then
' sets up the HTML container. Init copies and extracts the animation archive into the working
' folder and points the container at the same URL. Test reads variables from the page to set the
' score and message. TestComplete closes the window, empties the working folder and closes the
' container. Every phase pairs DebutTrace with FinTrace on each exit, rethrows
' WindowsApplicationException as is, and wraps any other exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Environment
Imports System.IO
Imports System.Windows.Forms


Friend Class AU4x899019
    Inherits AssignedUnitModel

#Region " Enum "

    ''' <summary>
    ''' One error number per phase, from 64510960 upward, set on the WindowsApplicationException
    ''' that wraps an unexpected failure in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899019_PreInit_Error = 64510960 'Erreur lors de la PreInit de la classe au_4x899019 - Code 01
        AU4x899019_Init_Error = 64510961 'Erreur lors de la Init de la classe au_4x899019 - Code 02
        AU4x899019_InitComplete_Error = 64510962 'Erreur lors de la InitComplete de la classe au_4x899019 - Code 03
        AU4x899019_PreTest_Error = 64510963 'Erreur lors de la PreTest de la classe au_4x899019 - Code 04
        AU4x899019_Test_Error = 64510964 'Erreur lors du Test de la classe au_4x899019 - Code 05
        AU4x899019_TestComplete_Error = 64510965 'Erreur lors de la TestComplete de la classe au_4x899019 - Code 06
    End Enum

#End Region


#Region " Propriétés publiques "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Tells the base model that this unit is HTML based.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' New Guid without arguments is not Guid.NewGuid, so every call returns the same
            ' value.
            Return New System.Guid
        End Get
    End Property
#End Region

#Region " Propriétés Protégées "

    ''' <summary>
    ''' Overloads hides the base Paths and types it as Component.Paths; CType fails if pioPaths
    ''' holds another type, and the setter stores any value without a check.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthodes publiques "

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim otmpTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Contrôle HtmlFile
            Dim oReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(otmpTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)

            ' Any state other than Ok is handed back as is, which skips container setup and
            ' MyBase.PreInit, so FinTrace has to run here.
            If oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' Runs only once the page check has passed; Init and Test then use the HtmlContainer
            ' that ApplicationManager holds.
            Call My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch e As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrow keeps the error number that the inner code set, instead of replacing it with
            ' PreInit_Error.
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit number, logged,
            ' then thrown.
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)

            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_PreInit_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oServerError
        Finally
            ' Finally runs on every path, including the early return and both throws.
            otmpTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the base PreInit's state becomes the result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim oFolderInfos As Base.Component.FolderInfos = Nothing
        Dim oFilesInfos As Base.Component.FileInfos = Nothing
        Dim otmpTools As New Tools.Common
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            oFolderInfos = New Base.Component.FolderInfos
            ' Source is SourceFilePath\Anims. The destination is WorkingFolder\reference, the same
            ' reference segment as in the URL, so with reference R1 the files land in
            ' WorkingFolder\R1 and are served at BaseAnimatedAusUri/R1/file name.
            oFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            oFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference")) 'Répertoire de destination

            'Ajoute les fichiers à copier et à extraire
            oFilesInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is queued, so FileCopy moves just that entry.
            oFolderInfos.FileInfosList.Add(oFilesInfos)

            ' The copy comes first, then the archive is extracted from its source path into the
            ' destination folder, with True passed as the third argument.
            Base.Component.FileSystem.FileCopy(oFolderInfos)
            Base.Component.FileSystem.ExtractFile(IO.Path.Combine(oFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), oFolderInfos.DestinationFolder, True)

            ' Rebuilds the URL that PreInit checked, so both phases point at the same page.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(otmpTools.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch oServerError As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_Init_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oServerError

        Finally
            ' References are cleared on every exit, as in PreInit.
            oFolderInfos = Nothing
            oFilesInfos = Nothing
            otmpTools = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' The Try block is empty, so in practice the phase only traces and returns
        ' MyBase.InitComplete.
        Try

        Catch oServerError As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)

            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_InitComplete_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oServerError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        ' Empty Try as in InitComplete; only tracing and MyBase.PreTest run.
        Try
        Catch oServerError As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)

            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_PreTest_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oServerError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Result is ByRef, so the caller's object is replaced with a new one whatever it held.
            result = New Interfaces.AssignedUnit.Result
            Dim blnBravo As Boolean
            ' CBool fails on a value it cannot convert, and that failure surfaces as Test_Error.
            blnBravo = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}))

            ' The score is only ever 100 or 0, never partial.
            If blnBravo Then
                result.Score = 100
            Else
                result.Score = 0
            End If

            Dim blnNoCheck As Boolean
            ' NoCheck is read only when the score is not 100, for the failure branch, where it
            ' chooses between response A and response B.
            blnNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            Dim tmpHtmlResult As String

            ' Success shows ItemsChecked raw. Failure shows ItemsNotChecked HtmlEncoded. For
            ' example, Bravo false and NoCheck true give score 0, the encoded ItemsNotChecked text
            ' and response A.
            If result.Score = 100 Then
                ' ToString on a missing variable throws NullReferenceException, which is reported
                ' as Test_Error.
                tmpHtmlResult = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), tmpHtmlResult)
            Else
                tmpHtmlResult = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString

                ' NoCheck is True only when the score is below 100 and the page flag is set, which
                ' picks response A.
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(tmpHtmlResult))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(tmpHtmlResult))

                End If
            End If
        Catch oServerError As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)

            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_Test_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oServerError
        End Try
        ' The extra "Ok" argument is passed only on this success path.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Returns Ok directly rather than calling MyBase.Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        ' Filled in only when cleanup fails, so the caller can show a warning box.
        Dim oMsgbxcon As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' The inner Try turns any failure to close the window or empty the folder into a
            ' returned state instead of an exception, so the outer Catch blocks never see these
            ' errors.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                'Nettoyage du dossier Au
                Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))

            Catch ex As Exception
                oMsgbxcon.Message = Me.Resources.GetStringValue("General_Message_AP")
                oMsgbxcon.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                oMsgbxcon.Buttons = MessageBoxButtons.OK
                oMsgbxcon.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning here skips CloseHtmlContainer and MyBase.TestComplete; the caller gets
                ' ShowDialogAndWaitForManualAction with an OK button and the warning icon.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsgbxcon)
            End Try

            ' Reached only after the window closed and the folder was emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oServerError As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim oServerError As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)

            ' Errors raised by CloseHtmlContainer get the TestComplete number.
            oServerError.ErrorNumber = enuExceptionNumber.AU4x899019_TestComplete_Error
            Trace.TraceError("Error : " + oServerError.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oServerError
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' After cleanup, the base TestComplete state becomes the result.
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
