' Drives one HTML-hosted exercise through the assigned-unit lifecycle of PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each of which ends by deferring to the base
' implementation unless it returns early. PreInit checks that the exercise page exists and opens
' the HTML container. Init copies and extracts the exercise files and points the container at that
' same page. Test reads variables from the embedded "flash" object to build a score and message.
' TestComplete closes the window, empties the working folder and closes the container. Every phase
' traces its start and end, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with that phase's error number.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports System.IO
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Settings come from Resources and folders from Paths. Init uses the folder from Paths(Resources)
''' as the base of its destination, and TestComplete empties that same folder.
''' </summary>
Friend Class AU4x899012
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Six consecutive error numbers, one per lifecycle phase, assigned to the wrapping
    ''' WindowsApplicationException so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899012_PreInit_Error = 64510918
        AU4x899012_Init_Error = 64510919
        AU4x899012_InitComplete_Error = 64510920
        AU4x899012_PreTest_Error = 64510921
        AU4x899012_Test_Error = 64510922
        AU4x899012_TestComplete_Error = 64510923
    End Enum

#End Region

#Region "Proprietes"

    ''' <summary>
    ''' Retourne le "AssignedUnitType"
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member with a property backed by pioPaths, so code in this class reads and
    ''' writes that field directly.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes Partagées"


#End Region

#Region "Methodes Publiques"

    ''' <summary>
    ''' Gestion du pretraitement AU
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim AUFunctions As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The page URL is BaseAnimatedAusUri + Var_MES_Reference + HtmlContainer_FileName_MES, the
        ' same three parts Init later hands to SetContentPath.
        Try
            'Test si le fichier html existe
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(AUFunctions.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' A state other than Ok is returned as-is, so neither InitHtmlContainer nor the base
            ' PreInit runs.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return state

            ' The container must exist before Init calls HtmlContainer.SetContentPath on it.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_PreInit_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        Finally
            AUFunctions = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Gestion de l'initialisation AU
    ''' Routine d'initialisation de l'application principale
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim AUFunctions As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The source is SourceFilePath\Anims, and the destination is the Paths(Resources)
            ' folder plus Var_MES_Reference, so each exercise reference gets its own subfolder.
            oFolderInfos = New FolderInfos With {.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims"), .DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))}
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Exactly one file mapping is registered, from File_SourceName_1 to
            ' File_DestinationName_1.
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy runs first, then the source file named by File_SourceName_1 in the Anims
            ' folder is extracted into the destination folder.
            FileSystem.FileCopy(oFolderInfos)
            FileSystem.ExtractFile(Path.Combine(oFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oFolderInfos.DestinationFolder, True)

            'Initialisation de l'application html
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(AUFunctions.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            ' Init and InitComplete use the same message text, so the error number is what tells
            ' the two apart.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_Init_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
            AUFunctions = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and returns the base result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try


        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_InitComplete_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Like InitComplete, this phase only traces and defers to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_PreTest_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' testResult is ByRef and replaced with a new Result, so any object the caller passed in is
    ''' discarded.
    ''' </summary>
    Public Overrides Function Test(ByRef testResult As Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Score is all-or-nothing: 100 when the movie's Bravo variable converts to True,
            ' otherwise 0.
            testResult = New Result()

            'Récupération du résultat du test dans la SWF
            testResult.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' NoCheck is read before the branch, but only when the score is not 100, the only
            ' case that uses it.
            Dim bNocheck As Boolean = (testResult.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            ' For example, Bravo True gives score 100 and a message from Html_WellDone_MES with
            ' ItemsChecked inserted unencoded. Bravo False with NoCheck True gives score 0 and
            ' Html_Response_A_MES with the HTML-encoded ItemsNotChecked.
            If testResult.Score = 100 Then
                Dim sItemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                testResult.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sItemsChecked)
            Else
                'Cas Nocheck (pas de correction)
                Dim sItemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                ' Both failure templates take the same HTML-encoded ItemsNotChecked string and
                ' differ only in the resource key.
                If bNocheck Then
                    testResult.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sItemsNotChecked))
                Else
                    testResult.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sItemsNotChecked))
                End If
            End If

        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_Test_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx
        End Try
        ' The Ok state is built here rather than taken from the base Test.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup happens in two stages: recoverable file cleanup first, then closing the container.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oMessageBoxContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' This inner Try catches every exception from closing the window or emptying the
            ' folder, including WindowsApplicationException, so none of those failures reach the
            ' outer handlers.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                'Le nettoyage des ressources n'est donc pas garantie, l'utilisateur en est averti
                oMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                oMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning early here skips CloseHtmlContainer and the base TestComplete. The
                ' caller is expected to show the warning from General_Message_AP and wait for the
                ' user.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
            End Try

            ' This is the only statement whose failure reaches the outer handlers, which wrap it
            ' with the TestComplete error number.
            My.Component.ApplicationManager.CloseHtmlContainer()


        Catch ioEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x899012_TestComplete_Error}
            Trace.TraceError("Error : " & oEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        Finally
            oMessageBoxContent = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only after the folder was emptied and the container
        ' closed without error.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes privées"

#End Region

End Class
