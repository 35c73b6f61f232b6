' Runs one HTML-hosted exercise through the assigned-unit lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each ending in the base-class version of that
' phase when it succeeds. PreInit checks that the reference HTML page can be found and opens the
' HTML container; Init copies and extracts the exercise archive into the working folder and points
' the container at that page. Test reads variables from the page's "flash" element to build a 0 or
' 100 score and a message. TestComplete closes the window, empties the working folder and closes
' the container. Every phase rethrows WindowsApplicationException unchanged, wraps any other
' exception with that phase's error number, and ends its trace before leaving.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.IO
Imports System.Web

#End Region

Class AU3x899010
    Inherits AssignedUnitModel

#Region " Enumerated "

    ''' <summary>
    ''' One error number per lifecycle phase, placed on the WindowsApplicationException that a phase
    ''' builds when it wraps an unexpected exception, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x899010_PreInit_Error = 74522373
        AU3x899010_Init_Error = 74522374
        AU3x899010_InitComplete_Error = 74522375
        AU3x899010_PreTest_Error = 74522376
        AU3x899010_Test_Error = 74522377
        AU3x899010_TestComplete_Error = 74522378
    End Enum

#End Region

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Marks this unit as HTML-based for code that reads the type through the base class.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' The local is never assigned, so the getter returns the structure's default value.
            Dim moReturn As System.Guid
            Return moReturn
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so this accessor is reached only through a
    ''' reference typed as this class; every phase here reads its paths through it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Methods "

    Public Overrides Function PreInit() As ReadyState
        Dim loCom As New Tools.Common
        'debut text debbug
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            ' The reference URL is built the same way as the content path that Init sets, from the
            ' base animated URI, the reference folder name and the container file name.
            Dim loReturnState As ReadyState
            'Verifie si le fichier de reference est present si absence on recommance l'extraction 
            loReturnState = My.Component.PreInit.IsHtmlFileExist(loCom.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
            ' A non-Ok state from the existence check goes back to the caller as it is, so the
            ' container is not opened and the base PreInit is skipped.
            If loReturnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return loReturnState
            End If
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace; only exceptions of other types are
            ' wrapped below.
            Throw
        Catch ex As Exception
            ' The inner exception is kept, so the log line and the caller see both the phase
            ' message and the original cause.
            Dim loEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx2.ErrorNumber = enuExceptionNumber.AU3x899010_PreInit_Error
            Trace.TraceError("Error : " & loEx2.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw loEx2
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when the file check returned Ok and the container was opened.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As ReadyState
        Dim loFolderInfos As FolderInfos
        Dim loFileInfos As FileInfos
        Dim loCom As New Tools.Common
        'Debut text debbug
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            loFolderInfos = New FolderInfos
            'Le chemin du dossier source
            loFolderInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            'Le chemin du dossier destination MESRéférence
            loFolderInfos.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' Only one file pair is added, so the copy below handles exactly that source and
            ' destination name.
            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(loFileInfos)
            'copier de fichier zenia dans le dossier destination
            FileSystem.FileCopy(loFolderInfos)
            'Extratire les dossiers dee fichier zenia
            FileSystem.ExtractFile(Path.Combine(loFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), loFolderInfos.DestinationFolder, True)
            ' This must come after the extraction, because the page it points to is one of the
            ' extracted files.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCom.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch loException As Exception
            Dim loExSupport As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, loException)
            loExSupport.ErrorNumber = enuExceptionNumber.AU3x899010_Init_Error
            Trace.TraceError("Error : " & loExSupport.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw loExSupport
        Finally
            ' The Finally block runs on success and after a rethrow alike, before the closing
            ' trace below.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loCom = Nothing
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        ' Reached only when the copy, the extraction and the content-path update all succeed.
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As ReadyState
        'debut text debbug
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' The Try block has no statements, so only the trace and the base InitComplete do any
        ' work.
        Try
            'Fin traitement specifique de la AU
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx2.ErrorNumber = enuExceptionNumber.AU3x899010_InitComplete_Error
            Trace.TraceError("Error : " & loEx2.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw loEx2
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
    Public Overrides Function PreTest() As ReadyState
        'debut text debbug
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' Empty like InitComplete; the phase only traces and defers to the base PreTest.
        Try
            'Fin traitement specifique de la AU
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim loEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx2.ErrorNumber = enuExceptionNumber.AU3x899010_PreTest_Error
            Trace.TraceError("Error : " & loEx2.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw loEx2
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        'Debut text debbug
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Dim lsItemsChecked As String
        Dim lsItemsNotChecked As String
        Dim lbNoCheck As Boolean
        Try
            ' A new Result replaces whatever the caller passed ByRef, even when reading the page
            ' fails afterwards.
            result = New Result
            ' CBool turns the "Bravo" value into the score: "True" gives 100 and "False" gives 0,
            ' while a value that cannot be converted throws and is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' AndAlso short-circuits, so "NoCheck" is read only when the score is not 100; on
            ' success lbNoCheck stays False without touching the page.
            lbNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            If result.Score = 100 Then
                'envoie un message bravo avec la liste des items cocher
                lsItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), lsItemsChecked)
            Else
                ' If the page returns Nothing for this variable, ToString throws a
                ' NullReferenceException, which ends up wrapped with the Test error number.
                lsItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                ' For example, Bravo = False and NoCheck = True select the Response_A text, while
                ' Bravo = False and NoCheck = False select Response_B; both branches HTML-encode
                ' the unchecked items.
                If lbNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(lsItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(lsItemsNotChecked))
                End If
            End If
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim loEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loEx2.ErrorNumber = enuExceptionNumber.AU3x899010_Test_Error
            Trace.TraceError("Error : " & loEx2.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw loEx2
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The phase reports Ok whatever the score; pass or fail is carried only by result.Score.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    Public Overrides Function TestComplete() As ReadyState
        Dim loMessageBoxContent As New MessageBoxContent
        'Debut TextDebug...
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            ' This inner Catch takes every exception type, including WindowsApplicationException,
            ' so a failure in these two cleanup steps never reaches the outer handlers.
            Try
                'fermeture fenetre Explorer instance avec Zenia.
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                'Suppression du contenu du dossier MESReference
                FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            Catch ex As Exception
                'BP 695 - AU - problème avec le libellé pour les attestations !!!!
                'creation de l'objet MessagBoxContent
                loMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                ' Builds a warning with a single OK button for the host to show.
                loMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                loMessageBoxContent.Buttons = MessageBoxButtons.OK
                loMessageBoxContent.Icon = MessageBoxIcon.Warning

                'Message d'alert !!!!
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This early return skips CloseHtmlContainer and the base TestComplete, so the
                ' container stays open while the dialog waits for the user.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, loMessageBoxContent)
            End Try
            'Fermeture du HtmlContainer
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch loEx As WindowsApplicationException
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            ' From here on, only a failure in CloseHtmlContainer can reach the outer handlers.
            Throw
        Catch ex As Exception
            Dim loEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx2.ErrorNumber = enuExceptionNumber.AU3x899010_TestComplete_Error
            Trace.TraceError("Error : " & loEx2.ToString)
            'fin text debbug
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw loEx2
        End Try
        'fin text debbug
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when the window was closed, the folder was emptied and the container was
        ' closed.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
