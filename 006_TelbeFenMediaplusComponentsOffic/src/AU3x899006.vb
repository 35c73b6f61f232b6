' Runs one HTML-hosted assigned unit through its lifecycle phases, which depend on each other's
' side effects. PreInit checks that the unit's HTML page exists and opens the HTML container
' window. Init copies and extracts the unit's archive into a working folder and points the
' container at the page. Test reads variables from the page's "flash" element to score the attempt
' and build a message. TestComplete closes leftover explorer windows, empties the working folder
' and closes the container, so each phase relies on the container opened in PreInit.
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports System.Windows.Forms

''' <summary>
''' Every overridden phase pairs DebutTrace with a FinTrace on each exit path. It rethrows
''' WindowsApplicationException unchanged and wraps any other exception with the phase's own error
''' number.
''' </summary>
Friend Class AU3x899006
    Inherits AssignedUnitModel

    ''' <summary>Constructeur</summary>
    Public Sub New()
        MyBase.New()
    End Sub
#Region " Enumérations "

    ''' <summary>Enumérations des messages pour les exceptions de cette class</summary>        
    Private Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' The six values are consecutive, one per lifecycle phase, and are used only as
        ''' ErrorNumber on wrapper exceptions raised by the matching method.
        ''' </summary>
        AU3x899006_PreInit_Error = 74522349

        AU3x899006_Init_Error = 74522350

        AU3x899006_InitComplete_Error = 74522351

        AU3x899006_PreTest_Error = 74522352

        AU3x899006_Test_Error = 74522353

        AU3x899006_TestComplete_Error = 74522354

    End Enum
#End Region
#Region " Proprietes "

    ''' <summary>
    ''' Always reports the unit as Html, which matches the HTML container used in PreInit, Init and
    ''' Test.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Hides the base Paths member, reading and writing pioPaths directly; PreInit, Init and
    ''' TestComplete all take their folders and URIs from it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Surcharges des procédures d'initialisation"

    ''' <summary>Cette procédure est appelée lors de la premiere initialisation de l'Ass-Unit, afin de connaitre si le fichier html existe</summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        
        Dim clsCommon As New Tools.Common
        Dim loopResult As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' The URL is built from BaseAnimatedAusUri, the Var_MES_Reference string and the
            ' HtmlContainer_FileName_MES string; Init builds the same URL, so both must change
            ' together.
            loopResult = My.Component.PreInit.IsHtmlFileExist(clsCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' When the page is missing or the check reports any non-Ok state, that state goes
            ' straight back to the caller. The container is then not opened and MyBase.PreInit is
            ' not called.
            If loopResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loopResult
            End If


            ' Ouvre la fenêtre html
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
           
        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of the application type pass through untouched, so an error
            ' number set deeper down is kept.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_PreInit_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exNew
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' This point is reached only after the container has been opened.
        Return MyBase.PreInit()
        
    End Function

    ''' <summary>Méthode surchargée qui initialise tout ce qui a trait à cet objet. Ex: Chargement de la structure d'un navigateur,création de fenetre,ordonnancement en mémoire et sur le disque</summary>
    ''' <returns>True si tous c'est bien passé , false dans le cas contraire</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        Dim clsCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim folderInfo As Client.Plugin.Base.Component.FolderInfos

        Dim fileInfo As Client.Plugin.Base.Component.FileInfos

        Try

            ' Create and fill Collection Folder
            folderInfo = New Client.Plugin.Base.Component.FolderInfos()
            ' Source is the "Anims" subfolder of SourceFilePath. Destination is
            ' WorkingFolder(Resources) plus the Var_MES_Reference string, the folder that
            ' TestComplete later empties.
            folderInfo.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")

            folderInfo.DestinationFolder = IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' Only one file, the source name File_SourceName_1, is registered; FileCopy writes it
            ' under the name File_DestinationName_1.
            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            ' Copy flash file (and HTML who point at)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            ' Desarchive le zip 
            Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(folderInfo.SourceFolder, Resources.GetStringValue("File_SourceName_1")), folderInfo.DestinationFolder, True)

            ' The content path is set only after extraction, so the page and its files are in
            ' place before the container is pointed at them.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(clsCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_Init_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exNew
        Finally
            ' Runs on both success and failure, clearing the locals after the exception is handled
            ' or rethrown.
            folderInfo = Nothing
            fileInfo = Nothing
            clsCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Has no work of its own: it traces, then returns MyBase.InitComplete, and keeps the standard
    ''' wrapper with the InitComplete error number.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_InitComplete_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exNew
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

    ''' <summary>
    ''' Like InitComplete, only traces and returns MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_PreTest_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exNew
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scores and describes the attempt entirely from values read out of the page, and returns Ok
    ''' without calling MyBase.Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Because result is ByRef, the caller's variable is replaced with this new object
            ' before any page read. A later failure therefore still leaves the caller holding it.
            result = New Interfaces.AssignedUnit.Result()

            ' Get result
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' CBool turns a Nothing return into False. For example, a "Bravo" value that converts
            ' to True gives Score 100, and anything converting to False gives 0. A value CBool
            ' cannot convert raises an exception that is wrapped with the Test error number.
            Dim noCheck As Boolean = CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            Dim item As String

            ' Set Message
            If result.Score = 100 Then
                ' On success the checked items go into the well-done text as returned, without
                ' HtmlEncode. A Nothing return from InvokeMember makes ToString fail and ends in
                ' the Test error.
                item = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), item)
            Else
                ' On failure the unchecked items are HTML-encoded before insertion. The template
                ' then depends on NoCheck: True selects Html_Response_A_MES and False selects
                ' Html_Response_B_MES.
                item = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                If noCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(item))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(item))
                End If
            End If

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_Test_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exNew
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' The message box content is built before the Try, so it is ready for the cleanup failure
        ' path below.
        Dim msg As Client.Plugin.Base.V1.Forms.MessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The inner Catch takes every exception, including WindowsApplicationException. Any
            ' failure while closing the explorer window or emptying the working folder therefore
            ' never reaches the outer handlers.
            Try
                'Ferme l'éventuelle fenetre de massage d'avertissement qui peut être resté ouverte sous l'explorer.
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' On supprime le dossier de travail
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch ex As Exception
                ' The warning uses General_Message_AP as its text and MessageBox_Title_Warning as
                ' its title, with a single OK button and a warning icon.
                msg.Message = Resources.GetStringValue("General_Message_AP")
                msg.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                msg.Buttons = MessageBoxButtons.OK
                msg.Icon = MessageBoxIcon.Warning

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning ShowDialogAndWaitForManualAction exits early, so the HTML container
                ' stays open and MyBase.TestComplete is not called on this path.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
            End Try

            ' Ferme la fenêtre html
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch exp As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Only CloseHtmlContainer can reach the outer handlers, since the cleanup steps above
            ' are fully caught by the inner Catch.
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exNew As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = enuExceptionNumber.AU3x899006_TestComplete_Error
            Trace.TraceError("Error : " & exNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exNew
        End Try

        ' Reached only when cleanup succeeded and the container was closed.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
