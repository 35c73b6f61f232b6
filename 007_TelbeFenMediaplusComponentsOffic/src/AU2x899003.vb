' Runs one HTML-hosted unit through the host's phases: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit checks that the page exists and sets up the HTML container. Init
' copies and extracts the animation files, then points the container at the same URL. Test reads
' variables from the page's "flash" member to set a score and build a message. TestComplete cleans
' up and closes the container. Every phase rethrows a WindowsApplicationException unchanged and
' wraps any other exception in one that carries that phase's code from enuExceptionNumber.
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

Friend Class AU2x899003
    Inherits AssignedUnitModel

#Region " Enumerations "
    ''' <summary>
    ''' Each phase has its own code, and the catch block of that phase puts it in ErrorNumber. A
    ''' logged failure can therefore be traced back to the phase it came from.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU2x899003_preinit_error = 74532255
        AU2x899003_init_error = 74532256
        AU2x899003_initcomplete_error = 74532257
        AU2x899003_pretest_error = 74532258
        AU2x899003_test_error = 74532259
        AU2x899003_testcomplete_error = 74532260
    End Enum
#End Region

#Region " Implémentations "
#Region " Propriétés "
    ''' <summary>
    ''' Reports the unit as HTML, which fits the HtmlContainer that every phase here works with.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

#Region " Méthodes "
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try


            ' The URL is made of BaseAnimatedAusUri, then the Var_MES_Reference folder, then the
            ' HtmlContainer_FileName_MES page. Init passes the same three parts to SetContentPath,
            ' so a change to one key must be made in both places.
            Dim result As AssignedUnit.ReadyState
            result = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_MES_Reference"), _
                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), _
                Resources)

            ' A result that is not Ok goes back to the host unchanged. In that case neither
            ' InitHtmlContainer nor the base PreInit runs.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return result
            Else
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
            End If


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with a bare Throw, so it keeps its own
            ' ErrorNumber and stack trace. Only the closing trace is written first.
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase message and code and logged through
            ' Trace.TraceError. The closing trace is written before it is thrown.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_preinit_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit result is returned only when the file check succeeded and the container
        ' was set up.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fi As Base.Component.FolderInfos
        Dim fil As Base.Component.FileInfos
        Try
            ' Copy files from the 'Anims' sub folder to the ausuri folder
            fi = New Base.Component.FolderInfos()
            ' Files come from the "Anims" subfolder of SourceFilePath. They go to a folder named
            ' by Var_MES_Reference under the unit's path, which is the folder that PreInit's URL
            ' points into.
            fi.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
            fi.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' Only one source/destination pair, File_SourceName_1 to File_DestinationName_1, is
            ' put in the copy list.
            fil = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fi.FileInfosList.Add(fil)
            Base.Component.FileSystem.FileCopy(fi, False)
            ' The extraction reads the file from the source folder, not from the copy just made,
            ' and writes its contents into the destination folder.
            Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(fi.SourceFolder, Resources.GetStringValue("File_SourceName_1")), fi.DestinationFolder, True)

            ' The content path is built from the same three parts that PreInit checked for
            ' existence.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_MES_Reference"), _
                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_init_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wex
        Finally
            ' The Finally block clears both locals on every exit, whether Init succeeds or throws.
            fi = Nothing
            fil = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            ' Sets testSave to False before the base InitComplete runs.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_initcomplete_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "PreTest")
        ' The Try block is empty, so PreTest only writes its traces and returns the base PreTest
        ' result.
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_pretest_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' Because result is ByRef, the caller's variable is replaced by a new Result object.
            result = New Interfaces.AssignedUnit.Result
            ' The page variable "Bravo" is converted with CBool. True gives a score of 100 and
            ' False gives 0. A value that CBool cannot convert throws and is reported as
            ' AU2x899003_test_error.
            result.Score = IIf(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})) = True, 100, 0)

            ' NoCheck is read only on failure, since it only affects the failure message.
            Dim bNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            Dim sResult As String

            ' On success, the ItemsChecked text is merged into the Html_WellDone_MES template.
            If result.Score = 100 Then
                sResult = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sResult)
            Else
                ' On failure, ItemsNotChecked is HTML-encoded before it goes into a response
                ' template.
                sResult = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()

                ' NoCheck decides which template is used: True selects Html_Response_A_MES and
                ' False selects Html_Response_B_MES.
                If bNoCheck = True Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sResult))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sResult))
                End If

            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_test_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wex
        End Try
        ' Test returns a new Ok state instead of the base Test result. The score and message reach
        ' the caller only through result.
        Tracehelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' The message box content is created before the Try blocks so that the inner catch can
        ' fill it in.
        Dim mbc As New Base.V1.Forms.MessageBoxContent()
        Tracehelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Try
                ' If closing the window or emptying the folder fails, the inner catch returns Ok
                ' together with a warning box. CloseHtmlContainer and the base TestComplete are
                ' then skipped, and the trace marks that a manual action is expected.
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch closingExplorer As Exception
                mbc.Message = Resources.GetStringValue("General_Message_AP")
                mbc.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                mbc.Buttons = MessageBoxButtons.OK
                mbc.Icon = MessageBoxIcon.Warning
                Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, mbc)
            End Try
            ' The container is closed only after both cleanup steps have succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899003_testcomplete_error
            Trace.TraceError("Error : " & wex.ToString())
            Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#End Region


#Region " Propriétés propres á  l'implémentation de cette classe "
    ''' <summary>
    ''' Provides CombineUrl for the URLs built in PreInit and Init.
    ''' </summary>
    Private Common As New Tools.Common

    ''' <summary>
    ''' The getter casts pioPaths to the PowerPoint Paths type, so a value of any other type there
    ''' makes the getter throw. The setter stores the value without any conversion.
    ''' </summary>
    Protected Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes propres á  l'implémentation de cette classe "
#End Region

#Region " Méthodes d'écoute des sous classes "
#End Region

End Class
