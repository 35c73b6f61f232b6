' Runs one HTML-hosted exercise through the plugin lifecycle: PreInit checks that the exercise
' page exists and opens an HTML container, Init copies and unpacks the animation files and points
' the container at that page, Test reads the outcome from the page into a score and message, and
' TestComplete tidies the resource folder and closes the container. PreInit and Init build the
' page address from the same three values, so the address that is checked is the one later loaded.
' Each of the six overrides is bracketed by DebutTrace/FinTrace and shares one error policy: a
' WindowsApplicationException is rethrown untouched, while any other exception is wrapped with
' that phase's number from enuExceptionNumber, logged with Trace.TraceError and thrown.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Diagnostics
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports System.Windows.Forms

Friend Class AU4x899001
    Inherits AssignedUnitModel

#Region "Private Enums"

    ''' <summary>
    ''' Error numbers form a consecutive block, 64510768 to 64510773, one per override in the order
    ''' they appear below; each generic catch stamps its own value, so a logged failure tells which
    ''' phase broke.
    ''' </summary>
    Private Enum enuExceptionNumber

#Region "Events management"

        AU4x899001_PreInit_Error = 64510768
        AU4x899001_Init_Error = 64510769
        AU4x899001_InitComplete_Error = 64510770
        AU4x899001_PreTest_Error = 64510771
        AU4x899001_Test_Error = 64510772
        AU4x899001_TestComplete_Error = 64510773

#End Region

    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Reports this unit as the HTML kind, which matches the HTML container used throughout the
    ''' lifecycle.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; the getter casts with CType, so if pioPaths holds
    ''' another type the cast throws InvalidCastException, which the phase catches wrap like any
    ''' other exception.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Plugin Events"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Création de la variable Common qui nous sera utile pour différentes fonctions
        Dim loCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreInit")
        Try
            Dim loReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' The page address joins BaseAnimatedAusUri, the Var_MES_Reference resource and the
            ' HtmlContainer_FileName_MES resource through CombineUrl; Init passes the same three
            ' values to SetContentPath, so changing one here means changing it there too.
            loReadyState = My.Component.PreInit.IsHtmlFileExist(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
            ' On any non-Ok state the unit stops here: the caller gets the check's own state, the
            ' container is not created and MyBase.PreInit is skipped, while the Finally block
            ' still runs.
            If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
                Return loReadyState
            Else
                ' The container is opened only once the page is known to exist; Init later uses
                ' HtmlContainer to load that page.
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace and the ErrorNumber already set by the
            ' code that raised it.
            Throw
        Catch ex As System.Exception
            ' Any other failure is wrapped with the class name in the message and the PreInit
            ' number, then logged before being thrown.
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw loEx
        Finally
            ' Finally runs on the early return and on both catch paths as well as on success.
            loCommon = Nothing
        End Try

        'Tracer la fin de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
        ' The base ready state is returned only when the page check passed and the container was
        ' opened.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Création de la variable Common qui nous sera utile pour différentes fonctions
        Dim loCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
        Dim loFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim loFileInfos As Client.Plugin.Base.Component.FileInfos
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Init")

        Try
            'Création de la variable loFolderInfos qui nous permettra de copier le dossier anims du cd vers le dossie de destination
            loFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' With SourceFilePath set to D:\Media, for example, the source becomes D:\Media\Anims.
            loFolderInfos.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ' The destination is the resource folder from Paths(Resources) plus a subfolder named
            ' by Var_MES_Reference; TestComplete later empties the same Paths(Resources) folder.
            loFolderInfos.DestinationFolder = Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            'Création de la variable loFileInfos qui services à extraire le fichier zip
            loFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file entry, built from the File_SourceName_1/File_DestinationName_1
            ' resource pair, is attached to the copy request.
            loFolderInfos.FileInfosList.Add(loFileInfos)

            'Copie de fichier
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(loFolderInfos)

            'Extraction du zip
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(loFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), loFolderInfos.DestinationFolder, True)

            ' Points the container opened in PreInit at the page whose existence PreInit checked,
            ' using the identical address.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            ' The base Init result is returned only after copy, extraction and content path all
            ' succeed; tracing ends first so the trace closes on this path.
            Return MyBase.Init()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            ' Exceptions already of the application type, such as those from FileCopy or
            ' ExtractFile if they raise it, pass through with their own error numbers.
            Throw
        Catch ex As System.Exception
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_Init_Error
            Trace.TraceError("Error : " + loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw loEx
        Finally
            ' Clearing the locals in Finally covers every exit: normal return, rethrow and wrapped
            ' throw.
            loFolderInfos = Nothing
            loFileInfos = Nothing
            loCommon = Nothing
        End Try
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "InitComplete")
        Try
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_InitComplete_Error
            Trace.TraceError("Error : " + loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw loEx
        End Try

        'Tracer la fin de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
        ' The ready state of this phase comes entirely from the base implementation.
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreTest")
        Try
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_PreTest_Error
            Trace.TraceError("Error : " + loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw loEx
        End Try

        'Tracer la fin de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
        ' As in InitComplete, the returned state is whatever the base PreTest gives.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The ByRef result is replaced by a new Result, so the caller gets score and message through
    ''' it, while the return value only reports the phase state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Test")
        Try
            'Instanciation des variables
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            'Calcul de la note : score en %
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            'Tracer la réponse de l'utilisateur suite au test
            Dim lbNoCheck As Boolean

            ' The flag is read only on failure, where it decides between the two failure messages.
            lbNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            'Si application globale
            If result.Score = 100 Then

                'Ok : Création du message
                Dim lsItemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                ' On success the items reported by the page as checked are merged into the
                ' well-done template through CreateMESItems.
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), lsItemsChecked)
            Else

                'Création du message à partir de la case à cocher reçue
                Dim lsItemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString

                ' Three outcomes are possible: Bravo true gives 100 and the well-done message;
                ' Bravo false with NoCheck true gives 0 and Html_Response_A_MES; Bravo false with
                ' NoCheck false gives 0 and Html_Response_B_MES. On both failure paths the
                ' unchecked items are HTML-encoded before being merged.
                If lbNoCheck Then
                    'Réponses FAUSSES : pas de case cochée
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(lsItemsNotChecked))
                Else
                    'Réponses FAUSSES : au moins une case cochée
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(lsItemsNotChecked))
                End If

            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            ' CBool on a page value that cannot be converted raises a plain exception, which falls
            ' to the next catch and gets the Test number.
            Throw
        Catch ex As System.Exception
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_Test_Error
            Trace.TraceError("Error : " + loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw loEx
        End Try

        'Tracer la fin de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Ok")
        ' The phase reports Ok whatever the score; a failed answer is conveyed only through
        ' result.Score and result.Message.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' The message box content is created up front but filled only if cleanup fails.
        Dim loMessageBox As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        'Tracer le Début de la Sub
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString(), "TestComplete")

        Try
            ' The inner Try isolates cleanup: any exception from closing the explorer window or
            ' emptying the resource folder, of any type, becomes a dialog request instead of an
            ' error.
            Try
                'fermeture de l'explorer
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)

                'Suppression du répertoire de ressource
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            Catch ex As System.Exception

                'Création du conteneur de MEssagBox
                loMessageBox.Message = Me.Resources.GetStringValue("General_Message_AP")
                ' The warning title and text come from resources, and a single OK button is
                ' offered.
                loMessageBox.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                loMessageBox.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                loMessageBox.Icon = MessageBoxIcon.Warning

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")

                ' In this case the caller is asked to show the dialog and wait for the user, and
                ' CloseHtmlContainer and MyBase.TestComplete are not reached.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, loMessageBox)

            End Try

            ' The container is closed only after cleanup succeeded, so a failure above leaves it
            ' open.
            My.Component.ApplicationManager.CloseHtmlContainer()

            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            ' Errors from closing the container or from the base TestComplete are handled by the
            ' outer catches, not turned into a dialog.
            Return MyBase.TestComplete()
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            ' Application exceptions raised after cleanup are rethrown unchanged, keeping their
            ' own error number.
            Throw
        Catch ex As System.Exception
            Dim loEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + MyBase.GetType().ToString(), ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x899001_TestComplete_Error
            Trace.TraceError("Error : " + loEx.ToString)
            'Tracer la fin de la Sub
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw loEx
        End Try
    End Function
#End Region

End Class
