Option Strict On
Option Explicit On 
Option Infer Off

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

''' <summary>
''' Classe bloquante : Lis et coche les passages qui figurent dans la fenêtre
''' </summary>
Friend Class AU4x899002
    Inherits AssignedUnitModel

#Region " Déclarations "


    ''' <summary>
    ''' Liste des erreurs pour cette classe
    ''' </summary>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Each phase sets its own number on the wrapped exception, so a logged error shows
        ''' which phase failed.
        ''' </summary>
        AU4x899002_PreInit_Error = 64510774
        '64510774 : Erreur durant la phase de pre-initialisation
        AU4x899002_Init_Error = 64510814
        '64510814 : Erreur durant la phase d'initialisation
        AU4x899002_InitComplete_Error = 64510816
        '64510816 : Erreur durant la phase d'Init Complete
        AU4x899002_PreTest_Error = 64510817
        '64510817 : Erreur durant la phase de pre-test
        AU4x899002_Test_Error = 64510819
        '64510819 : Erreur durant la phase de test
        AU4x899002_TestComplete_Error = 64510820
        '64510820 : Erreur durant la phase de test complete

    End Enum

#End Region


#Region " Propriétés "


    ''' <summary>
    ''' Type de classe
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property


    ''' <summary>
    ''' Renvoi l'ID Guid de cette unité assignée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Remplace la propriétée of base class .Paths
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds a Paths object of another
            ' type; Nothing passes through.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            ' Because the property is Shadows, code holding this object through a base-class
            ' reference uses the base Paths property, not this one.
            Me.pioPaths = Value
        End Set
    End Property


#End Region


#Region " Méthodes "


    ''' <summary>
    ''' PreInit de l'unité assignée
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim objCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Lancement de la première phase de PreInit
            Dim pBack As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                                                                                Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                                                                                                Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), _
                                                                                                                                Me.Resources)
            ' Any state other than Ok from the existence check is returned as is. The HTML
            ' container is then not initialised and the base PreInit does not run.
            If pBack.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return pBack

            'Initilalisation du container HTML
            'Ceci permettra de charger la fenêtre en mode caché (appel effectué dans la méthode PreInitComplete)
            'En mode caché et pour preserver les ressources, l'AU doit être une 
            'singleton. (Les ressources ne sont totalement libérées qu'à la fermeture de l'AU)
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' An exception that is already a WindowsApplicationException is rethrown unchanged
            ' to keep its own ErrorNumber. The trace is closed here because the FinTrace after
            ' the Try is not reached on this path.
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_PreInit_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewEx

        Finally

            ' This runs both on the early return above and when an exception is thrown.
            objCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after this class's own checks and setup have succeeded.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Init de l'unité assignée
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The same Var_MES_Reference value names the destination subfolder here, the URL
            ' segment checked in PreInit, and the content path set below, so all three use one
            ' value.
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            ' Copie des animations dans le dossier temporaire d'animation
            objFolderInfos.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ' This folder, Me.Paths(Me.Resources), is the one emptied in TestComplete, so
            ' everything copied or extracted under it is removed there.
            objFolderInfos.DestinationFolder = Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' Traitement individuel des fichiers.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Only this one file pair is listed, so the copy handles this file alone.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' Copie les fichiers d'animations dans le dossier temporaire (depuis le dossier des UD).
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Copie des fichiers nécessaires au test dans le dossier de travail
            Client.Plugin.Base.Component.FileSystem.ExtractFile( _
                Path.Combine(objFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), _
                objFolderInfos.DestinationFolder, True)

            'Déclaration de l'URL relative de la fenêtre de l'unité assignée
            My.Component.ApplicationManager.HtmlContainer.SetContentPath( _
                        objCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                     Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                     Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_Init_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewEx

        Finally

            objFolderInfos = Nothing
            objFileInfos = Nothing
            objCommon = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' The base Init runs only after the copy, the extraction and the content path have all
        ' succeeded.
        Return MyBase.Init()

    End Function


    ''' <summary>
    ''' InitComplete de l'unité assignée
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' The body is empty, so only the tracing and the base InitComplete take effect.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                                            Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' PreTest de l'unité assignée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' The body is empty, so only the tracing and the base PreTest take effect.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_PreTest_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function



    ''' <summary>
    ''' Test de l'unité assignée
    ''' </summary>
    ''' <param name="result">Résultat du test : score et message de correction</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The caller's ByRef result is always replaced by a new instance, so nothing
            ' passed in survives.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            ' Scoring is all or nothing: the page's "Bravo" variable, converted to Boolean,
            ' gives 100 or 0. CBool of Nothing gives False, so a missing value scores 0. A
            ' value that cannot convert throws and is reported with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            'Cochage des éléments checkbox accepté par AP
            Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            Dim strTmp As String
            ' This branch tests the exact value set above, so changing the two score values
            ' means changing this test too.
            If result.Score = 100 Then
                'Bonne réponse
                strTmp = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), strTmp)
            Else
                'Mauvaise réponse
                strTmp = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' NoCheck decides only the wrong-answer message; the same item list is encoded
                ' in both cases.
                If blnNoCheck Then
                    'Une case checkbox non cochée(pas de pénalité) qu'il faut rappeler
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strTmp))
                Else
                    'Une case checkbox cochée à tord (pénalité)
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strTmp))
                End If
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_Test_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNewEx

        End Try

        ' This closing trace is reached only when scoring and building the message raised no
        ' exception.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok is returned whatever the score; the outcome reaches the caller only through
        ' result.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' TestComplete de l'unité assignée
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' The message box is created before the Try so the inner Catch can fill it and return
        ' it with the state.
        Dim objMessageBoxContent As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Failures while closing tabs or emptying the folder are not thrown. They become a
            ' warning dialog and a wait for manual action. CloseHtmlContainer and the base
            ' TestComplete are then skipped, and the folder is not emptied if closing the tabs
            ' failed first.
            Try
                ' Fermeture des onglets suplémentaire de l'explorateur
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                'Efface le contenu du dossier temporaire
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            Catch ex As Exception

                'Propose un dialogue box
                objMessageBoxContent.Message = Me.Resources.GetStringValue("General_Message_AP")
                objMessageBoxContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                objMessageBoxContent.Buttons = MessageBoxButtons.OK
                objMessageBoxContent.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' The trace is closed with the state name because this early return skips the
                ' closing trace at the end.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMessageBoxContent)

            End Try

            ' Fermeture du thread parent de la fenêtre
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            'Encapsulage de l'erreur
            Dim objNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objNewEx.ErrorNumber = CType(AU4x899002.enuExceptionNumber.AU4x899002_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & objNewEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete runs only after the tabs are closed, the folder is emptied and
        ' the container is closed.
        Return MyBase.TestComplete

    End Function


#End Region


End Class
