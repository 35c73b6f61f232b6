Imports System.Drawing
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports System.Windows.Forms
Imports File = System.IO.File
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces


#Region "AutoAnimer"

''' <summary>
''' HTML-type assigned unit. The host calls PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete in turn. Each phase passes a WindowsApplicationException on unchanged, and wraps
''' any other exception with that phase's own error number.
''' </summary>
Friend Class AU3x699016
    Inherits AssignedUnitModel

#Region " Enumérations "

    ''' <summary>
    ''' There is one error number per phase, so a logged failure shows which step raised it. Keep
    ''' each value distinct from the other codes in this plug-in.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x699016_PreInit_Error = 22372725                                       ' Code erreur de l'étape PreInit
        AU3x699016_Init_Error = 22372726                                          ' Code erreur de l'étape Init
        AU3x699016_InitComplete_Error = 22372727                                  ' Code erreur de l'étape InitComplete
        AU3x699016_PreTest_Error = 22372728                                       ' Code erreur de l'étape PreTest
        AU3x699016_Test_Error = 22372729                                          ' Code erreur de l'étape Test
        AU3x699016_TestComplete_Error = 22372730                                  ' Code erreur de l'étape TestComplete
    End Enum

#End Region

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.EnuAuType
        Get
            Return AssignedUnitModel.EnuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Cette fonction retourne l'objet Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Cette fonction est appelée avant l'initialisation de l'unité affectée afin de vérifier que tous les composants nécessaires à cette unité affectée sont disponibles.
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' La phase de prétraitement va vérifier la présence et/ou le statut de tous les composants nécessaires à l'initialisation de l'unité affectée. 
    ''' Si les composants si ils sont nécessaires à l'unité affectée sont manquants, cette dernière ne pourra se réaliser. La valeur retournée par cette 
    ''' fonction sera comparée avec le statut souhaité de l'unité affectée à l'intérieur du diagramme de vol. 
    ''' Si ces deux informations sont identiques ou de signification identique (Immuable et Verrouillé par exemple), cela signifie que l'unité affectée 
    ''' peut être réalisée en l'état.
    ''' Si ces deux informations sont différentes, cela signifie que la difficulté augmente pour cette unité affectée, mais il sera toujours possible de réaliser 
    ''' l'unité affectée avec une action manuelle sur cette dernière.
    ''' Ce mécanisme permet aussi de passer une unité affectée directement à l'état achevé lorsque celle-ci est, soit disant, réalisée préalablement 
    ''' (Réalisation rapportée dans l'application hôte par exemple).
    ''' Exemple: Une course automobile. Un produit contient un exercice de type "Course automobile" en deux parties.
    ''' La première partie simplifiée. La voiture est reliée à son support. Il suffit de réaliser l'action de la libérer.
    ''' La deuxième partie devient automatique. Une fois que l'action de libérer la voiture est réalisée, la simulation de la course est lancée.
    ''' Le statut initial "Passif" est donc modifié au début de la course, pour être positionné à "Actif".
    ''' Afin d'éviter que la simulation soit relancée en cas de fermeture de l'application, le statut passe à "Achevé" en fin de simulation.
    ''' Cela fait que pendant que le produit est lancé dans son ensemble. les phases d'initialisations des composants sont lancées. Dans le cas d'une course
    ''' automobile comme on vient de le voir, dès que l'utilisateur libère la voiture, la simulation est automatiquement lancée car le statut de chaque 
    ''' unité est mis à jour au fur et à mesure de la réalisation du produit et donc le lancement et l'arrêt des composants aussi.
    ''' </remarks>
    Public Overloads Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Création de l'objet Common
        Dim oiCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' On vérifie que le fichier HTML de l'exercice existe
            Dim lsUri As String = oiCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))
            ' Any state other than NoActionCompleted, for example when the exercise HTML file is
            ' missing, is returned as it stands. In that case the HTML container is never
            ' initialised.
            Dim loReadyState As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(lsUri, Resources)

            ' Si l'état retourné n'est pas celui attendu, on quitte
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Sortie de la méthode avec le code retour correspondant
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            ' The container is created only after the file check passes. Init later sets its
            ' content path, so Init relies on PreInit having succeeded.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)


        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Cette fonction initialize l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' Cette méthode va prendre en charge tous les traitements d'initialisation des composants ou assets nécessaires à l'unité affectée. 
    ''' Cela peut être la copie des fichiers nécessaires à son exécution, l'initialisation de tables en base de données, etc..   
    ''' </remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim oSrcFici As FileInfos
        Dim oSrcDosi As FolderInfos
        ' Création de l'objet Common
        Dim oiCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Copie du fichier source dans le répertoire de travail
            oSrcDosi = New FolderInfos
            oSrcDosi.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            ' The destination uses the same Var_MES_Reference segment as the URL built in PreInit
            ' and below. This keeps the URL pointing at the folder the files are copied into.
            oSrcDosi.DestinationFolder = IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            oSrcFici = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oSrcDosi.FileInfosList.Add(oSrcFici)

            ' The file is copied first. The extraction below then reads from the source folder,
            ' not from the copy, and unpacks into the same destination folder.
            Base.Component.FileSystem.FileCopy(oSrcDosi)

            Base.Component.FileSystem.ExtractFile(IO.Path.Combine(oSrcDosi.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oSrcDosi.DestinationFolder, True)

            ' This must run after the copy and the extraction, so the content path points at files
            ' that already exist in the working folder.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oiCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))


        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_Init_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw loEx
        Finally
            ' These locals are cleared on every exit path, including the error paths.
            oSrcDosi = Nothing
            oSrcFici = Nothing
            oiCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Cette fonction est appelée une fois l'unité affectée initialisée. 
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' Cette méthode peut aussi être utilisée pour réaliser certains traitements différés. 
    ''' Par exemple, si l'initialisation de l'unité affectée se traduit par le lancement d'un composant. Il peut être impossible de vérifier durant 
    ''' la phase d'initialisation que le composant est correctement lancé. Il faut alors attendre que la phase InitComplete de la séquence d'initialisation 
    ''' soit appelée pour alors vérifier que l'application est effectivement en cours de lancement.    
    ''' </remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' This phase adds no work of its own, and the state returned comes from the base class.
        Try

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Cette fonction est appelée avant l'exécution du test de validation de l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' La méthode pré-test est appelée lorsque l'utilisateur a manipulé la souris ou a réalisé une action avec le clavier sur le poste de travail. 
    ''' Certaine classe comme les animations sons, ou les animations textes ne nécessitent pas d'attendre l'action de l'utilisateur pour commencer la réalisation de l'unité affectée.
    ''' Suivant la valeur retournée par la méthode pré-test. Ces composants seront soit laissé indépendants pour le reste de l'utilisation, ou seront fermés afin 
    ''' de libérer les ressources nécessaires pour la suite de la réalisation.
    ''' </remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException
            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_PreTest_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette fonction est appelée tant que l'unité affectée doit être évaluable et que ses conditions de réussite ne sont pas atteintes.
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' Cette méthode qui est appelée toutes les 200 ms peut être utilisée pour vérifier l'action de l'utilisateur sur le poste de travail, la fermeture d'une 
    ''' application ou tout autre opération nécessitant d'avoir une action en temps réel sur l'application en cours de réalisation. 
    ''' Si le composant ne doit rien réaliser durant cette phase de la réalisation, il faut que cette méthode retourne le code à priori le plus fréquent. 
    ''' soit NoActionCompleted ou Completed.
    ''' </remarks>
    ''' <exclude/>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim lbNoCheck As Boolean
        Dim lsItems As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The caller's result object is replaced on every call. Nothing from a previous call
            ' is kept.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' Scoring is all or nothing: 100 when the page variable "Bravo" converts to True,
            ' otherwise 0. A Nothing value converts to False and gives 0.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)

            ' NoCheck only selects which failure message template is used below.
            lbNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"NoCheck"}))

            If result.Score = 100 Then
                ' If GetVariable returns Nothing, ToString throws, and the failure is reported as
                ' the Test phase error.
                lsItems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), lsItems)

            Else
                ' On failure the list of missed items is read instead of the list of checked
                ' items.
                lsItems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsNotChecked"}).ToString()
                If lbNoCheck Then
                    ' The item list is HTML-encoded before it goes into the message.
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(lsItems))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(lsItems))
                End If
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_Test_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns NoActionCompleted whatever the score. The score and message reach the
        ' caller only through result.
        Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)    ' Sortie de la méthode avec le code retour correspondant
    End Function

    ''' <summary>
    ''' Cette fonction est appelée lorsque l'unité affectée ne doit plus être évaluable.
    ''' </summary>
    ''' <returns>Retourne un code indiquant l'état de l'unité affectée par rapport au diagramme de vol</returns>
    ''' <remarks>
    ''' Ces conditions de réussite ont été atteintes ou si l'utilisateur a validé cette dernière au travers de la manipulation d'un bouton.
    ''' Cette méthode est notamment utilisée pour afficher la boîte de dialogue des tests complétés 
    ''' </remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim ioMessageBoxContent As New MessageBoxContent 'déclaration des objets Message et options de boites de dialogues avec l'utilisateur
        Dim loBrowsers As SHDocVw.ShellWindows
        Dim loBrowser As SHDocVw.InternetExplorer
        Dim lsBrowserName As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Any failure while closing windows or emptying the folder gives a warning dialog and
            ' a manual-action state instead of an exception. In that case the HTML container is
            ' not closed.
            Try
                loBrowsers = New SHDocVw.ShellWindows()
                ' ShellWindows lists both File Explorer and Internet Explorer windows. Filtering
                ' on the host executable name keeps only the File Explorer ones.
                For Each loBrowser In loBrowsers
                    lsBrowserName = System.IO.Path.GetFileNameWithoutExtension(loBrowser.FullName).ToLower
                    If lsBrowserName = "explorer" Then
                        If loBrowser.LocationURL.Replace("%20", " ").ToLower.Contains(Resources.GetBaseStringValue("JalralorExercise_Folder").ToLower) Then
                            ' Matching windows are closed before the working folder is emptied.
                            loBrowser.Quit()
                        End If
                    End If
                Next

                ' On vide le dossier "Working"
                Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch ex As Exception
                ' Préparation des données à afficher au titulaire, d'abord dans l'objet MessageBoxContent.
                With ioMessageBoxContent
                    .Message = Resources.GetStringValue("General_Message_AP")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, ioMessageBoxContent)
            End Try

            ' The container is closed only after the windows were closed and the folder was
            ' emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim loEx As WindowsApplicationException

            loEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU3x699016_TestComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw loEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
#End Region
