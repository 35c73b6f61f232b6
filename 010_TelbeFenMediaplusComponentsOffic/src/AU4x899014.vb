' Drives one assigned unit of the HTML kind through the staged lifecycle inherited from
' AssignedUnitModel. PreInit checks that the unit's HTML page exists under BaseAnimatedAusUri and
' opens the HTML container. Init copies and extracts the unit's files from the "Anims" source
' folder into a working subfolder named by Var_MES_Reference, then points the container at that
' same page. Test reads Flash variables through the container to set a 100 or 0 score and an HTML
' message, and TestComplete removes the working files and closes the container. Every stage pairs
' DebutTrace with FinTrace on each exit path and wraps unexpected errors into a
' WindowsApplicationException carrying a stage-specific number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports System.Windows.Forms

Friend Class AU4x899014
    Inherits AssignedUnitModel

#Region "Constantes Locales"

    ''' <summary>
    ''' Holds one error number per lifecycle stage, each one higher than the last. A stage sets its
    ''' number on the WindowsApplicationException it builds only when it wraps some other exception
    ''' type.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899014_PreInit_Error = 64510930
        AU4x899014_Init_Error = 64510931
        AU4x899014_InitComplete_Error = 64510932
        AU4x899014_PreTest_Error = 64510933
        AU4x899014_Test_Error = 64510934
        AU4x899014_TestComplete_Error = 64510935
    End Enum

#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Assigning to the property name sets the value returned by Get, so this always reports Html.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Type = enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim cpcGuid As System.Guid

            Return cpcGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member by name, so this accessor reads and writes pioPaths only for
    ''' calls bound to this class; a call made through an AssignedUnitModel reference reaches the
    ''' base member instead.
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

#Region "Méthodes publiques"

#Region "Enchainement des étapes de lancement d'une AU"

#Region "Trace dans le fichier .. & dans le visu"

    ''' <summary>
    ''' Returns the ReadyState from the existence check unchanged when it is not Ok, without calling
    ''' the base class; otherwise it opens the container and returns MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim cpcReadyState As AssignedUnit.ReadyState
        Dim cpcCommon As New Tools.Common()

        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Builds the page URL from BaseAnimatedAusUri, then the reference folder, then the
            ' container file name. Init builds the same URL, so the page checked here is the one
            ' later loaded.
            cpcReadyState = My.Component.PreInit.IsHtmlFileExist(cpcCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
            If cpcReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return cpcReadyState
            Else
                ' Init and Test work through ApplicationManager.HtmlContainer, which this call
                ' prepares with the unit title.
                ApplicationManager.InitHtmlContainer(Resources.Title)
            End If

        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the original exception so it keeps its own error number and
            ' stack trace instead of being wrapped a second time.
            Throw

        Catch objExcept As Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException

        Finally
            ' Finally also runs after the early Return above, so the helper is released on every
            ' path.
            cpcCommon = Nothing
        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Appel de la classe mère
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Stages the unit's files into the working folder and loads the page into the container. Any
    ''' failure is surfaced as Init_Error unless it is already a WindowsApplicationException.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim cpcList As FolderInfos
        Dim cpcFileInfos As FileInfos
        Dim cpcCommon As New Tools.Common()

        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            cpcList = New FolderInfos
            ' For example, a SourceFilePath of C:\Unit gives a source folder of C:\Unit\Anims.
            cpcList.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            cpcList.DestinationFolder = System.IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' Only one source/destination pair is queued, and both names come from resources, so
            ' FileCopy handles just that file.
            cpcFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            cpcList.FileInfosList.Add(cpcFileInfos)

            FileSystem.FileCopy(cpcList)
            ' Extraction reads the archive from the source folder, not from the copy just made,
            ' and writes into the reference subfolder that the URL below points to.
            FileSystem.ExtractFile(System.IO.Path.Combine(cpcList.SourceFolder, Resources.GetStringValue("File_SourceName_1")), cpcList.DestinationFolder, True)

            ApplicationManager.HtmlContainer.SetContentPath(cpcCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch objExcept As Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_Init_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException

        Finally
            cpcList = Nothing
            cpcFileInfos = Nothing
            cpcCommon = Nothing
        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Appel de la classe mère
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Only traces entry and exit and returns the base class result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch objExcept As System.Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException

        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Appel de la classe mère
        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Like InitComplete, this only traces and returns MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch objExcept As System.Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException

        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Appel de la classe mère
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Replaces whatever the caller passed in result with a new Result, and returns Ok on success
    ''' without calling MyBase.Test. The outcome travels in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The Flash variable "Bravo" goes through CBool. A value that converts to True gives
            ' 100, and anything else that converts gives 0. A value CBool cannot convert throws
            ' and is reported as Test_Error.
            result.Score = If(CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' AndAlso short-circuits, so "NoCheck" is read only when the score is not 100. On
            ' success noCheck is False and is not used.
            Dim noCheck As Boolean = (result.Score <> 100) AndAlso CBool(ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            Dim strListeElts As String

            ' On success the message lists ItemsChecked as returned. On failure it lists
            ' ItemsNotChecked after HtmlEncode.
            If result.Score = 100 Then
                strListeElts = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strListeElts)
            Else
                strListeElts = ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()

                ' When NoCheck is true the failure message uses template A, and otherwise template
                ' B.
                If noCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strListeElts))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strListeElts))
                End If
            End If
        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch objExcept As System.Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_Test_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException

        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Reaching this line means no exception occurred, so Ok is returned whether the score is
        ' 100 or 0.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test. Cleanup failures become a dialog request instead of an exception.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim objMessageBoxContent As New MessageBoxContent()

        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' This inner Catch takes every exception, WindowsApplicationException included. The
            ' outer handlers therefore see only failures from CloseHtmlContainer.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
            Catch objExcept As Exception
                ' Fills the warning dialog from resources, shown with an OK button and an
                ' exclamation icon, for the caller to display.
                objMessageBoxContent.Message = Me.Resources.GetStringValue("General_Message_AP")
                objMessageBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                objMessageBoxContent.Buttons = MessageBoxButtons.OK
                objMessageBoxContent.Icon = MessageBoxIcon.Exclamation

                ' Trace de fin
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")

                ' Returning here skips CloseHtmlContainer and MyBase.TestComplete. The container
                ' stays open while the caller waits for the manual action.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMessageBoxContent)
            End Try

            ' Reached only after the explorer window was closed and the working folder emptied
            ' without error.
            ApplicationManager.CloseHtmlContainer()
        Catch objExcept As WindowsApplicationException

            ' Trace de fin & envoie de l'exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch objExcept As System.Exception

            ' Trace de l'erreur et de la pile d'appel grace au system.diagnostic
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objExcept)
            objException.ErrorNumber = enuExceptionNumber.AU4x899014_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)

            ' Trace de fin  & envoie de l'exception 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException

        End Try

        ' Trace de retour
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Appel de la classe mère
        Return MyBase.TestComplete
    End Function


#End Region

#End Region

#End Region

End Class
