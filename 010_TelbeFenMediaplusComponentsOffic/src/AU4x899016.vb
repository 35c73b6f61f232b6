Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports System.IO
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' HTML-type unit. PreInit checks that the exercise page exists, Init copies and extracts the
''' animations and points the container at them, Test reads the learner's answers from the Flash
''' object, and TestComplete closes the windows and clears the working folder.
''' </summary>
Friend Class AU4x899016
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own error number, set on the wrapped exception so the caller can tell
    ''' which phase failed. The values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899016_PreInit_Error = 64510942
        AU4x899016_Init_Error = 64510943
        AU4x899016_InitComplete_Error = 64510944
        AU4x899016_PreTest_Error = 64510945
        AU4x899016_Test_Error = 64510946
        AU4x899016_TestComplete_Error = 64510947
    End Enum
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
    ''' Shadows hides the base Paths with a typed view of the same pioPaths field. The cast
    ''' throws InvalidCastException if pioPaths holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim cls_Tool As New Tools.Common
        Dim roResult As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '-----------------------------------------------------------------------------------------------------------------
            'Check we have assets to work with, if not the unit must not be proposed for test or learn 
            '-----------------------------------------------------------------------------------------------------------------
            roResult = My.Component.PreInit.IsHtmlFileExist(cls_Tool.CombineUrl(Paths.BaseAnimatedAusUri, _
               New String() {Resources.GetStringValue("Var_MES_Reference"), _
            Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'If you want to add more preInit controles, do not forget to check the result!!!
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If roResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return roResult
            ' The HTML container is created only after the asset check has passed; when the
            ' page is missing, the non-Completed ready state is returned before this line.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch appEx As WindowsApplicationException
            ' A WindowsApplicationException is already wrapped and numbered, so it is rethrown
            ' unchanged. This Catch must stay before the generic one, because VB takes the
            ' first matching Catch.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_PreInit_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wApEx
        Finally
            cls_Tool = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioFolderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfo As Client.Plugin.Base.Component.FileInfos
        Dim cls_Tool As New Tools.Common
        '-----------------------------------------------------------------------------------------------------------------
        ' Add here the code which must be execute only once at plugin starting
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' 2) Copie des fichiers Animés vers le dossier cours\MES\calc dans le cache
            pioFolderInfo = New Client.Plugin.Base.Component.FolderInfos
            pioFolderInfo.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            ' This destination folder sits under ReferenceFilePath, which TestComplete empties
            ' as a whole.
            pioFolderInfo.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            pioFileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfo.FileInfosList.Add(pioFileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfo)

            ' The archive is read from the source folder, not from the copy made just above.
            ' Both calls target the same destination folder built from Var_MES_Reference.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(pioFolderInfo.SourceFolder, Resources.GetStringValue("File_SourceName_1")), pioFolderInfo.DestinationFolder, True)

            ' 3) Définition du chemin du fichier HTML du conteneur
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(cls_Tool.CombineUrl(Paths.BaseAnimatedAusUri, _
               New String() {Resources.GetStringValue("Var_MES_Reference"), _
                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch appEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_Init_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wApEx
        Finally
            ' The Finally runs on success and on failure, so the helpers are released even
            ' when the exception is rethrown.
            pioFolderInfo = Nothing
            pioFileInfo = Nothing
            cls_Tool = Nothing
        End Try

        '-----------------------------------------------------------------------------------------------------------------
        ' End of specific code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire FinTrace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' No unit-specific work runs after the student workbook is opened; the empty Try only
    ''' keeps the common tracing and error pattern before deferring to the base.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----------------------------------------------------------------------------------------------------------------
        ' Add here the code which must be execute after opening the student workbook
        ' Active workbook is the student file (Not the reference file)
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch appEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_InitComplete_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wApEx
        End Try
        '-----------------------------------------------------------------------------------------------------------------
        ' End of specific code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function


    ''' <summary>
    ''' Like InitComplete, this phase adds nothing of its own and returns the base ready state.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----------------------------------------------------------------------------------------------------------------
        ' Add your code here
        ' Active workbook is the student file (And NOT the reference file)
        ' Used in certain cases (exo Excel)
        ' How to use, check the sample code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch appEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_PreTest_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wApEx
        End Try
        '-----------------------------------------------------------------------------------------------------------------
        ' End of specific code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Get callback values
        '-----------------------------------------------------------------------------------------------------------------
        ' Add your code here
        ' The active workbook is the student file (and NOT the reference file)
        ' How to use, check the sample code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Checking
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Get score out off 100
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"}), Boolean), 100, 0)

            ' Ne pas mettre à jour le résultat si la case "Ne pas corriger" est cochée
            Dim pnNoCheck As Boolean
            ' NoCheck is read and used only when the score is not 100. It picks
            ' response A (box ticked) or response B for the message listing the unchecked
            ' items.
            pnNoCheck = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}), Boolean)


            Dim Items As String
            If result.Score = 100 Then ' all are done so ... bravo !
                ' ToString on Nothing throws a NullReferenceException, which the generic Catch
                ' wraps as AU4x899016_Test_Error. The item list must therefore always be
                ' readable once the score is decided.
                Items = CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}), Object).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), Items)
            Else
                ' On failure only the unchecked items are listed, and they are HTML-encoded
                ' before being placed in the message.
                Items = CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}), Object).ToString
                If pnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), _
                               My.Component.Test.HtmlEncode(Items))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), _
                               My.Component.Test.HtmlEncode(Items))
                End If

            End If

        Catch appEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_Test_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wApEx
        End Try
        '-----------------------------------------------------------------------------------------------------------------
        ' End of specific code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test reports Completed directly instead of calling the base Test; the outcome is
        ' carried by result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim roMessageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent()
        '-----------------------------------------------------------------------------------------------------------------
        ' Add your code here
        ' The active workbook is the student file (and NOT the reference file)
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Try
                ' The explorer window is closed before the folder is emptied.
                My.Component.TestComplete.CloseExplorerWindow(Resources) 'En cas de visu de la Leçon avec visu splitée
                ' ReferenceFilePath(Resources) is the parent of the folder Init copies and
                ' extracts into, so this clears the animation files together with anything
                ' else left there.
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources)) 'Document Propre
            Catch ex As Exception
                roMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                roMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                roMessageBoxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                roMessageBoxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Any failure while closing the window or emptying the folder is turned into a
                ' warning dialog instead of an exception, including a
                ' WindowsApplicationException, which this inner Catch also takes. Returning
                ' here skips CloseHtmlContainer and MyBase.TestComplete, so the container
                ' stays open until the manual action is handled.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, roMessageBoxContent)
            End Try

            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch appEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wApEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                Me.GetType.ToString(), ex)
            wApEx.ErrorNumber = enuExceptionNumber.AU4x899016_TestComplete_Error
            Trace.TraceError("Error : " & wApEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wApEx
        End Try
        '-----------------------------------------------------------------------------------------------------------------
        ' End of specific code
        '-----------------------------------------------------------------------------------------------------------------
        ' Attention : Laissez ce TraceHelp à la place du commentaire WriteEntry
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
