Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.IO

''' <summary>
''' HTML assigned unit. Each phase override traces its entry and exit and rethrows unexpected errors
''' as WindowsApplicationException with a phase number.
''' </summary>
Friend Class AU4x899015
    Inherits AssignedUnitModel

#Region "Fonctions privées :"

    ''' <summary>
    ''' One error number per phase, consecutive from PreInit to TestComplete, set on the wrapped
    ''' exception each phase throws.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32

        AU4x899015_PreInit_Error = 64510936
        AU4x899015_Init_Error = 64510937
        AU4x899015_InitComplete_Error = 64510938
        AU4x899015_PreTest_Error = 64510939
        AU4x899015_Test_Error = 64510940
        AU4x899015_TestComplete_Error = 64510941
    End Enum

#End Region

#Region "Constructeur :"

    Public Sub New()

    End Sub

#End Region

#Region "Propriétés générées :"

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
    ''' Narrows the base pioPaths to Component.Paths. If it holds another type, CType throws and the
    ''' phase fails with its own wrapped error number.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Phase de pré initialisation : Vérification des pré-requis et modification du mode interactif :"

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CurrentReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration et instantianation de la fonction communes :
        Dim tlsCommon As Tools.Common = New Tools.Common
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The page URL joins the base animated URI, the reference folder and the page file
            ' name. Init later points the container at a URL built the same way.
            CurrentReadyState = My.Component.PreInit.IsHtmlFileExist(tlsCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
            ' Any state other than Ok is handed back as is, so the HTML container is never mounted
            ' for a missing page.
            If CurrentReadyState.ReadyState <> ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return CurrentReadyState
            End If
            'Permet de monter dynamiquement le container html :
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As WindowsApplicationException
            'Ajoute la trace de fin de la méthode en cours :
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already wrapped exceptions pass through unchanged so their own ErrorNumber is kept.
            ' Anything else is wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_PreInit_Error
            Trace.TraceError("Error : " & fex.ToString)
            'Ajoute la trace de fin de la méthode en cours :
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw fex
        Finally
            'Libère la mémoire des objets actifs en .Net
            tlsCommon = Nothing
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'La pré - initialisation est OK :
        Return MyBase.PreInit
    End Function

#End Region

#Region "Phase d'initialisation des propriétés de la classe :"

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FolderInfosContainer As FolderInfos
        Dim FileInfosContainer As FileInfos
        'Déclaration et instantianation de la fonction communes :
        Dim tlsCommon As Tools.Common = New Tools.Common
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            FolderInfosContainer = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            FolderInfosContainer.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ' The destination sits inside Paths(Resources), the same folder TestComplete empties,
            ' so the unpacked files are removed at the end.
            FolderInfosContainer.DestinationFolder = System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            FileInfosContainer = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                                                                                   Me.Resources.GetStringValue("File_DestinationName_1"))
            FolderInfosContainer.FileInfosList.Add(FileInfosContainer)
            'Copie du répertoire contenant les composants propres à la leUniteMetier -> Le module d'exécution se chargera de les copier dans le répertoire de travail de l'application
            FileSystem.FileCopy(FolderInfosContainer)
            ' Extraction reads the archive from the source folder, not from the copy, and unpacks
            ' it into the reference folder under the working path.
            FileSystem.ExtractFile(IO.Path.Combine(FolderInfosContainer.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), FolderInfosContainer.DestinationFolder, True)
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(tlsCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_Init_Error
            Trace.TraceError("Error : " & fex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw fex
        Finally
            FolderInfosContainer = Nothing
            FileInfosContainer = Nothing
            'Libère la mémoire des objets actifs en .Net
            tlsCommon = Nothing
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "Phase de post initialisation :"

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' This phase adds only tracing before deferring to the base.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_InitComplete_Error
            Trace.TraceError("Error : " & fex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw fex
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Phase de pré - test :"

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' This phase adds only tracing before deferring to the base.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_PreTest_Error
            Trace.TraceError("Error : " & fex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw fex
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Phase d'évaluation des résultats :"

    Public Overrides Function Test(ByRef result As Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim strItemsNotChecked As String
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The caller's result is always replaced by a new instance, so nothing it held before
            ' survives this call.
            result = New Result
            ' The score is all or nothing. A Bravo value of "True" gives 100, while Nothing or
            ' "False" gives 0. A value CBool cannot convert throws and surfaces with the Test
            ' error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' NoCheck is read only when the score is not 100, where it chooses between responses
            ' A and B.
            Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            If result.Score = 100 Then
                ' On success the list is read from ItemsChecked, despite the variable name, and is
                ' passed on without HtmlEncode, unlike both failure branches. ToString on a
                ' missing variable throws.
                strItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strItemsNotChecked)
            Else
                strItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemsNotChecked))
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_Test_Error
            Trace.TraceError("Error : " & fex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw fex
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly without calling the base Test phase.
        Return New ReadyState(ReadyState.enuReadyState.Ok)
    End Function

#End Region

#Region "Phase de post - test :"

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim CurrentMessageBoxContent As MessageBoxContent = New MessageBoxContent
        'Ajoute les deux traces de début et de fin de la méthode en cours :
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Any failure here, even a WindowsApplicationException, becomes a warning dialog state
            ' instead of an error, and the HTML container is then left open. If closing the window
            ' throws, the folder is not emptied.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
            Catch ex As Exception
                CurrentMessageBoxContent.Message = Me.Resources.GetStringValue("General_Message_AP")
                CurrentMessageBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                CurrentMessageBoxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                CurrentMessageBoxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, CurrentMessageBoxContent)
            End Try
            ' Reached only when the window was closed and the working folder emptied without
            ' error.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            'Ajoute la trace de fin de la méthode en cours :
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim fex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            fex.ErrorNumber = enuExceptionNumber.AU4x899015_TestComplete_Error
            Trace.TraceError("Error : " & fex.ToString)
            'Ajoute la trace de fin de la méthode en cours :
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw fex
        End Try
        'Ajoute la trace de fin de la méthode en cours :
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
