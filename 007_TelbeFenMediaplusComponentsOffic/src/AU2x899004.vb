' Runs one HTML-based assigned unit through its lifecycle. PreInit checks that the MES HTML file
' exists and opens the shared HTML container. Init copies and extracts the animation into the MES
' subfolder and points the container at that page. Test reads variables from the page's "flash"
' element to score the answer and build the message. TestComplete empties the working folder and
' closes the container. Each method traces its start and end, and wraps any unexpected exception
' in a WindowsApplicationException that carries a number for that phase.
Option Explicit On 
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.IO
Imports System.Windows.Forms
''' <summary>
''' AI
''' </summary>
Friend Class AU2x899004
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Each value becomes ErrorNumber only in the generic catch of the matching phase. A
    ''' WindowsApplicationException raised lower down is rethrown unchanged and keeps its own
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x899004_preinit_error = 74532261
        AU2x899004_init_error = 74532262
        AU2x899004_initcomplete_error = 74532263
        AU2x899004_pretest_error = 74532264
        AU2x899004_test_error = 74532265
        AU2x899004_testcomplete_error = 74532266
    End Enum

    ''' <summary>
    ''' Used only for CombineUrl, to build the same content URL in PreInit and Init.
    ''' </summary>
    Dim Common As New Tools.Common


#Region "Overrides"
    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property


#Region "Income and outcome property"


    ''' <summary>
    ''' Gives the base pioPaths field the Powerpoint Paths type. DirectCast in the getter throws
    ''' InvalidCastException if the base holds a Paths object of another type.
    ''' </summary>
    Protected Shadows Property Paths As Powerpoint.Component.Paths
        Get
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Powerpoint.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region


#Region "Méthodes"

    ''' <summary>
    ''' Returns early with a non-Ok state when the HTML file is missing. Otherwise it creates the
    ''' container and returns the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim eRS As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(Me.Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)

            ' A failed check skips both container creation and MyBase.PreInit.
            If eRS.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return eRS

            End If

            ' Creates the HtmlContainer that Init, Test and TestComplete later use through
            ' ApplicationManager. Those methods rely on PreInit having reached this line.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the class name and the preinit number. It is
            ' logged through Trace before being thrown.
            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_preinit_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw waex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the animation from the Anims source folder into the MES subfolder and then points the
    ''' container at the MES page. Returns the base Init result on success.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFoInfos As FolderInfos
        Dim oFiInfos As FileInfos

        Try
            'Copie du fichier d'animation dans le sous-dossier Movie\MES
            'Création de l'objet Folderinfos pour la copie
            oFoInfos = New Base.Component.FolderInfos()
            oFoInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            oFoInfos.DestinationFolder = IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' Exactly one source/destination pair is queued, so FileCopy handles a single file.
            oFiInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoInfos.FileInfosList.Add(oFiInfos)

            'copie du fichier
            Base.Component.FileSystem.FileCopy(oFoInfos, False)

            '21/03/2018 - Ajout de l'extraction de l'animation exclusivement en local tant que dossier privé (pour la version publique, il est copié puis supprimé lors de l'init de l'exercice après décryptage).
            Base.Component.FileSystem.ExtractFile(Path.Combine(oFoInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oFoInfos.DestinationFolder, True)

            ' Runs only after the copy and the extraction have succeeded. If either throws, the
            ' container keeps its previous content.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_init_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")

            Throw waex

        Finally

            ' The Finally block clears both locals on success and on every exception path.
            oFoInfos = Nothing
            oFiInfos = Nothing

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Sets the shared InitComplete flag testSave to False before returning the base
            ' result.
            My.Component.InitComplete.testSave = False

        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_initcomplete_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw waex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Method to be overridden by subsequent implementations
    ''' </summary>

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' The Try block is empty, so the catches cannot fire. PreTest only traces and returns
        ' MyBase.PreTest().
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_pretest_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw waex

        End Try


        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test the result of the Assigned Unit
    ''' </summary>

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim strText As String
        Dim blnNoCheck As Boolean

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Because result is ByRef, the caller's variable is replaced by a fresh Result before
            ' any page variable is read.
            result = New Interfaces.AssignedUnit.Result()

            ' Score is all or nothing. If the page's Bravo variable converts to True the score is
            ' 100, otherwise 0. A value that CBool cannot convert raises an exception that ends in
            ' the test_error wrapper.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)


            'récupération de la valeur NoCheck pour savoir si l'exo demande coché ou décocher les items juste)
            blnNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"NoCheck"}))

            'pour score 
            If result.Score = 100 Then
                ' On a score of 100 the ItemsChecked list goes into the well-done message. If the
                ' page returns Nothing here, ToString throws and the test_error path is taken.
                strText = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strText)
            Else

                ' On a score below 100 the ItemsNotChecked list is used, and the text is
                ' HTML-encoded before it goes into the message.
                strText = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsNotChecked"}).ToString()

                ' blnNoCheck was read from the page only when the score was below 100, because
                ' AndAlso short-circuits. True selects Response_A and False selects Response_B.
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strText))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strText))
                End If

            End If


        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_test_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw waex

        End Try

        ' The extra "Ok" argument marks the successful end in the trace.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly and does not call MyBase.Test.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Action to be executed after test
    ''' </summary>

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim oMessageBoxContent As New MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Try

                ' The inner Try catches every exception from closing the window or emptying the
                ' folder, including WindowsApplicationException. Such a failure becomes a returned
                ' ShowDialogAndWaitForManualAction state with a warning box, not a thrown error.
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            Catch ex As Exception
                'Message blocant utilisateur : no action

                oMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                oMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Warning

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")

                ' Returning here skips CloseHtmlContainer and MyBase.TestComplete, so the
                ' container stays open.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)

            End Try

            ' The container is closed only after the window has been closed and the folder
            ' emptied.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch waex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim waex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)

            waex.ErrorNumber = CInt(enuExceptionNumber.AU2x899004_testcomplete_error)

            Trace.TraceError("Error : " & waex.ToString())

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw waex

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every cleanup step succeeded.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
