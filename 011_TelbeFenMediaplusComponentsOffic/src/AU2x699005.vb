' Runs one HTML-type assigned unit through the base model's phases. PreInit checks that the unit's
' HTML page exists and sets up the HTML container. Init copies and extracts the unit's archive
' into a working folder and points the container at the page. Test reads variables back from the
' hosted content to build a score and a message, and TestComplete closes the explorer window,
' empties the working folder and closes the container. Paths and Resources supply every folder,
' URL and text, and each phase pairs DebutTrace with FinTrace and wraps unexpected exceptions with
' its own error number.
Option Explicit On
Option Strict On

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x699005
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Shared helper whose CombineUrl builds the page URL that PreInit checks and that Init loads
    ''' into the container.
    ''' </summary>
    Dim Common As New Tools.Common

    ''' <summary>
    ''' Définit de type d'author ( Html ou Propriétaire ou Flash )
    ''' par défaut au input dans le dictionnaire
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Fixed to Html, so this unit is always handled as HTML content, whatever the
            ' resources contain.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    Protected Property Paths As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds any other type; Nothing
            ' passes through, and the first member access on it then fails inside a phase.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region " Liste Exceprions "

    ''' <summary>
    ''' One error number per phase, each one above the last, set only on exceptions that a phase
    ''' wraps itself, so a logged failure names the phase it came from.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x699005_PreInit_Error = 22493242
        AU2x699005_Init_Error = 22493243
        AU2x699005_InitComplete_Error = 22493244
        AU2x699005_PreTest_Error = 22493245
        AU2x699005_Test_Error = 22493246
        AU2x699005_TestComplete_Error = 22493247
    End Enum
#End Region

    ''' <summary>
    ''' Pass où les ressources, traductions et images sont analysés par exemple
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path of this method (early return, rethrow, wrap or normal end) calls
        ' FinTrace, so the trace stays balanced.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Si la page Html n'existe pas
            Dim CurrentRS As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)
            ' Any state other than Ok is handed back as is, which skips both the container set-up
            ' and MyBase.PreInit, so the unit stops before Init.
            If CurrentRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return CurrentRS
            Else
                'Initialisation du contener html
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
            End If

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that it is not wrapped twice;
            ' any other exception gets the PreInit error number below.
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x699005_PreInit_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw EX2
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is reached only after the page check passed and the container was
        ' initialised.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Phase où les fichiers sont extrats, où les objets des fichiers sont chargés
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FI As BaseComponent.FileInfos
        Dim FLIs As BaseComponent.FolderInfos
        Try
            Try
                FLIs = New BaseComponent.FolderInfos
                ' Source files are read from the Anims subfolder of the source path; the
                ' destination is a folder named after the Var_MES_Reference value inside the
                ' working folder.
                FLIs.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
                FLIs.DestinationFolder = IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

                ' A single source/destination name pair, both taken from resources, is the only
                ' entry in the copy list.
                FI = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                FLIs.FileInfosList.Add(FI)
                BaseComponent.FileSystem.FileCopy(FLIs, False)
                ' The archive is extracted from the source folder, not from the copy, into the
                ' same destination folder. The content path is set only after this step.
                BaseComponent.FileSystem.ExtractFile(System.IO.Path.Combine(FLIs.SourceFolder, Resources.GetStringValue("File_SourceName_1")), FLIs.DestinationFolder, True)

                'Chargement de la page Html
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

            Catch ex As WindowsApplicationException
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                EX2.ErrorNumber = enuExceptionNumber.AU2x699005_Init_Error
                Trace.TraceError("Error : " & EX2.ToString)
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw EX2
            End Try
        Finally
            ' Runs on success and on every exception path, after the inner Catch has already
            ' traced and rethrown.
            FLIs = Nothing
            FI = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Phase où les objets de l'interfaces graphiques sont initialisés
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The flag is cleared before the base InitComplete runs; any failure here is wrapped
            ' with the InitComplete number.
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x699005_InitComplete_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw EX2
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Phase où les objets de tests sont chargés
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Adds no work of its own: it only traces and returns the base PreTest result.
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x699005_PreTest_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw EX2
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Phase où les tests sont effectués
    ''' Dans cets cette phase on vas élaborés les différent message qui seront
    ''' afficher dans la phase du TestComplete
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim b_Check_if_NotChecked As Boolean
        Try

            'Faire les différents tests ici
            'Si le score est à 100
            'Dans cette phase
            result = New AssignedUnit.Result
            ' The Bravo variable is converted with CType, so True or "True" gives 100, and False
            ' or Nothing gives 0. A string that is not a Boolean throws InvalidCastException,
            ' which is wrapped as a Test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)
            ' NoCheck is read only when the score is not 100, since only the failing path uses it,
            ' to choose between the A and B response texts.
            b_Check_if_NotChecked = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"), Boolean)


            Dim listitemschecked As String

            ' Only the scores 100 and 0 can occur here. A pass builds the well-done text from the
            ' ItemsChecked list.
            If result.Score = 100 Then
                listitemschecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), listitemschecked)
            Else
                Dim listitemsnotchecked As String
                ' A fail always reads ItemsNotChecked, whichever response text is chosen below.
                listitemsnotchecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' Example: with a score of 0, NoCheck True picks response A, and NoCheck False (or
                ' Nothing) picks response B; both HTML-encode the list before inserting it.
                If b_Check_if_NotChecked Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(listitemsnotchecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(listitemsnotchecked))
                End If

            End If
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw
        Catch ex As Exception
            Dim EX2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            EX2.ErrorNumber = enuExceptionNumber.AU2x699005_Test_Error
            Trace.TraceError("Error : " & EX2.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test")

            Throw EX2
        End Try

        ' A successful Test returns a new Ok state, not MyBase.Test. The caller gets the score and
        ' message through the ByRef result.
        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Phase du TestComplete
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Filled in only when cleanup fails, then returned inside the ReadyState for the caller to
        ' show.
        Dim msgb As New MessageBoxContent
        Dim common As New Tools.Common

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Try
                ' Any exception from closing the window or emptying the folder, including
                ' WindowsApplicationException, is caught by the inner Catch. It never reaches the
                ' outer handlers.
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' Ajouter le code pour vider le shared
                BaseComponent.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch ex As Exception
                ' On a cleanup failure, a warning with one OK button is returned and the phase
                ' waits for manual action. CloseHtmlContainer and MyBase.TestComplete are skipped
                ' in that case.
                With msgb
                    .Message = Resources.GetStringValue("General_Message_AP")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgb)
            End Try

            ' The container is closed only after the window was closed and the working folder was
            ' emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Ex2.ErrorNumber = enuExceptionNumber.AU2x699005_TestComplete_Error
            Trace.TraceError("Error : " & Ex2.ToString)
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Ex2
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when cleanup and closing the container both succeeded; the final state
        ' comes from the base TestComplete.
        Return MyBase.TestComplete()

    End Function


End Class
