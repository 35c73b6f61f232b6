' Runs one HTML-based assigned unit through its lifecycle phases, each overridden to add its own
' work before deferring to the base class. PreInit checks that the unit's HTML page exists under
' the animated-units URI and initialises the shared HTML container. Init copies and unpacks the
' unit's zip into a reference-named destination folder and points the container at the page. Test
' scores the user by reading variables from the page's "flash" element, and TestComplete closes
' explorer windows, empties the destination folder and closes the container. Each phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with that phase's number
' from enuExceptionNumber.
Option Explicit On
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

Friend Class AU4x899004

    Inherits AssignedUnitModel

#Region " Propriétés "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

#End Region ' Propriétés

#Region " Méthodes "

#Region " Propriétés protégées "

    ''' <summary>
    ''' Re-types the inherited pioPaths object as the Excel component's Paths type, which exposes
    ''' BaseAnimatedAusUri and SourceFilePath. The CType raises InvalidCastException if the stored
    ''' object is of another type. Because it is Shadows, code that holds a base-class reference
    ''' still reaches the base property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region ' Propriétés protégées 

#Region " Méthodes surchargées "

#Region " Phase 1 : Initialisation "

    ''' <summary>Etat de préinitialisation de la classe.</summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oCommon As New Tools.Common

        ' Every way out of this method calls FinTrace first, including the early return and both
        ' catch branches, so the begin and end traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The page URL is built from three segments in array order: the animated-units base URI,
        ' the folder named by Var_MES_Reference, then the container file name. Init builds the
        ' same URL for SetContentPath.
        Try

            '-------------------------------------------
            ' Control de la présence du fichier HTML
            '-------------------------------------------
            Dim strAnimatedAuDirectory As String = oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                      New String() {Resources.GetStringValue("Var_MES_Reference"), _
                                                                                    Resources.GetBaseStringValue("HtmlContainer_FileName_MES")})

            ' The readiness check on the HTML file comes before the container is created, so a
            ' missing page stops the phase before anything is opened.
            Dim _Result As ReadyState = My.Component.PreInit.IsHtmlFileExist(strAnimatedAuDirectory, Me.Resources)
            ' Any state other than Ok is handed straight back to the caller, and the container is
            ' not initialised. FinTrace is called here because this return skips the one at the
            ' end.
            If _Result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _Result
            End If

            '-----------------------------------------
            ' Initialisation du container HTML
            '-----------------------------------------
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-typed exceptions are rethrown as they are, so an error raised deeper keeps
            ' its own number and is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and tagged with this phase's
            ' error number before being logged and thrown.
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_PreInit_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WaEx
        Finally
            ' The Finally block also runs on the early return and on both throws.
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Only reached when the HTML check passed and the container was initialised. The base
        ' class then supplies the final state.
        Return MyBase.PreInit

    End Function

    ''' <summary>Etat d'initialisation de la classe.</summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFilesInfos As FileInfos
        Dim oCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            '-------------------------------------------
            ' Définition et exécution de la commande 
            ' de copie des fichiers dans le dossier source
            '-------------------------------------------
            oFolderInfos = New FolderInfos
            ' The source is the "Anims" subfolder of SourceFilePath. The destination is the folder
            ' Paths returns for these resources, plus the Var_MES_Reference folder, the same
            ' reference segment used in the page URL.
            oFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            oFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' The folder holds a single source-to-destination file pair, both names read from
            ' resources.
            oFilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFilesInfos)

            ' FileCopy copies the listed file. The zip is then extracted from its source-folder
            ' path, not from the copy, into the destination folder. After that the container is
            ' pointed at the page URL, so the files are in place before the page is shown.
            FileSystem.FileCopy(oFolderInfos)

            '--------------------------------------------------------------------
            ' Décompresse dans le dossier destination la racine du fichier Zip 
            '--------------------------------------------------------------------
            FileSystem.ExtractFile(IO.Path.Combine(oFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), _
                                   oFolderInfos.DestinationFolder, True)


            '-------------------------------------------
            ' Définition du chemin d'accès à la page
            ' HTML
            '-------------------------------------------
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                               New String() {Resources.GetStringValue("Var_MES_Reference"), _
                                                                                             Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}) _
                                                                            )
        Catch WaEx As WindowsApplicationException
            ' Same error pattern as PreInit, with the Init error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_Init_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WaEx
        Finally
            ' Drops the local references on every exit path.
            oFolderInfos = Nothing
            oFilesInfos = Nothing
            oCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Reached only after the copy, extraction and content path all succeed.
        Return MyBase.Init
    End Function

    ''' <summary>Etat de fin d'initialisation de la classe.</summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The Try block holds no work, so this phase only traces and returns the base state. The
        ' error branches keep the same shape as the other phases.
        Try


        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_InitComplete_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WaEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region ' Phase 1 : Initialisation

#Region " Phase 2 : Test "

    ''' <summary>Etat de pré - test.</summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' As in InitComplete, the Try block is empty and the phase simply defers to the base
        ' class.
        Try

        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_PreTest_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WaEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>Etat de test.</summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' result is ByRef, so any Result the caller passed in is replaced by this new one.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' CBool turns the "Bravo" variable returned by the page into a Boolean. For example,
            ' True gives a Score of 100 and False gives 0. A value CBool cannot convert raises an
            ' exception, which the generic catch wraps with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' NoCheck is read only when the score is not 100: it only affects the failure message.
            Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            Dim strMsg As String

            ' Score can only be 100 or 0 here, so this branch is the success case.
            If result.Score = 100 Then
                ' On success the ItemsChecked text goes into the message without HtmlEncode, while
                ' both failure branches encode their ItemsNotChecked text.
                strMsg = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strMsg)
            Else
                strMsg = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' NoCheck chooses the failure message: true selects Html_Response_A_MES and false
                ' selects Html_Response_B_MES.
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strMsg))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strMsg))
                End If

            End If

        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_Test_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WaEx
        End Try

        ' The phase reports Ok whatever the score, so pass or fail reaches the caller only through
        ' result.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region ' Phase 2 : Test

#Region " Phase 3 : Finalisation "

    ''' <summary>Etat de fin de test.</summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' The message box content is filled in only if cleanup fails.
        Dim oMbContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' The inner Try keeps cleanup failures from becoming exceptions. Explorer windows open
            ' on the destination folders are closed first, and then the folder given by Paths for
            ' these resources is emptied.
            Try
                '-------------------------------------------------------------------------------------
                ' Fermeture des explorer qui sont ouverts sur le dossier destination de chacun 
                ' des fichiers de l'unité affectée
                '-------------------------------------------------------------------------------------
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)

                '-------------------------------------------------------------------------------------
                ' Suppression des fichiers extraits dans le dossier destination
                ' suite à la décompression
                '-------------------------------------------------------------------------------------
                FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            Catch ex As Exception
                ' The warning text and title come from resources, with a single OK button and a
                ' warning icon.
                oMbContent.Message = Me.Resources.GetStringValue("General_Message_AP")
                oMbContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                oMbContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                oMbContent.Icon = System.Windows.Forms.MessageBoxIcon.Warning

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' After a cleanup failure the phase returns early and asks for a dialog and manual
                ' action. The HTML container is then left open and the base TestComplete is not
                ' called.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMbContent)

            End Try

            '---------------------------------------------------------
            ' Fermeture du contrôle HTML
            '---------------------------------------------------------
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch WaEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Errors outside the cleanup block, such as one from closing the container, are
            ' wrapped with the TestComplete number.
            Dim WaEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                        & Me.GetType.ToString(), ex)
            WaEx.ErrorNumber = CType(enuExceptionNumber.AU4x899004_TestComplete_Error, Integer)

            Trace.TraceError("Error : " & WaEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WaEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when cleanup and the container close both succeed.
        Return MyBase.TestComplete()
    End Function

#End Region ' Phase 3 : Finalisation

#End Region ' Méthodes surchargées 

#End Region ' Méthodes

#Region " Enumérations "

    ''' <summary>
    ''' Each phase's generic catch stores its own member here as the ErrorNumber of the wrapped
    ''' exception, so the number identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899004_PreInit_Error = 64510835
        AU4x899004_Init_Error = 64510838
        AU4x899004_InitComplete_Error = 64510839
        AU4x899004_PreTest_Error = 64510841
        AU4x899004_Test_Error = 64510842
        AU4x899004_TestComplete_Error = 64510844
    End Enum

#End Region ' Enumérations

End Class ' AU4x899004
