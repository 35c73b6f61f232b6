Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Component.Unit.User.V2.Template
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports System.IO
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


Friend Class AU3x6701
    Inherits AssignedUnitModel

#Region "Enum OfficesApps"
    ''' <summary>Fichiers de travail fermés par application Office : Word, un document.</summary>
    Private Enum OfficesApps
        Word = 1
    End Enum
#End Region

#Region "Variables"

    'définition des numéros d'exception pour cette classe
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each method wraps unexpected errors with its own number, so the number in a trace
        ''' identifies the phase that failed.
        ''' </summary>
        AU3x6701_PreInit_Error = 22372317
        AU3x6701_Init_Error = 22372318
        AU3x6701_InitComplete_Error = 22372319
        AU3x6701_PreTest_Error = 22372320
        AU3x6701_Test_Error = 22372321
        AU3x6701_TestComplete_Error = 22372322
        AU3x6701_getBuildingBlockEntry_Error = 22372323
        AU3x6701_isDocumentOpened_Error = 22372324

    End Enum

    ''' <summary>
    ''' Filled at the end of PreInit and read in TestComplete to restore Word settings. It stays
    ''' Nothing when PreInit returned early or failed before saving.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private document As Microsoft.Office.Interop.Word.Document = Nothing


#End Region


#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' non utilisé pour le moment 
        End Get
    End Property

    ''' <summary>
    ''' Fichiers de l'UT
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Constructeur 
    ''' </summary>
    ''' <remarks>Définition des propriétés de l'UT</remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' La méthode PreInit a pour rôle de vérifier l'état de l'environnement (au niveau des applications utilisées dans la démonstration).
    ''' Pour utiliser, cette unité de test, Word 2013 doit être fermé. S'il est ouvert, il sera fermé automatiquement
    ''' </summary>
    ''' <remarks>
    ''' Sauvegarde des paramètres modifiés de l’utilisateur</remarks>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Validate entries
            ' on teste si l'application est autorisée pour ce jeu d'exercices
            ' Message présent dans le fichier de paramètres
            ' Non Autorisée   - GIMP.exe
            ' Autorisée       - 

            Dim resultPreInit As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' When the application is not allowed, the working folder is left untouched and no
            ' user settings are saved.
            If resultPreInit.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultPreInit
            End If

            'Empty working folder
            FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))

            'Execute Common Pre Init tasks
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Record modified parameters
            'Enregistrer les paramètres modifiés de l'utilisateur de Word
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch oExcAS As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so the error number set by a
            ' helper is kept. Any other exception is wrapped below with this method's own
            ' number.
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_PreInit_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oExcAS

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only after the folder was emptied and the settings were
        ' saved.
        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Initialisations diverses (avant la clic sur démarrer)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'If a document is opened in Word, save it (to avoid opening popup windows when closing Word)
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                ' Only the active document is saved. Other open documents are left as they
                ' are.
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

            'Définition de la liste des fichiers par défaut qui sont les seuls ouverts de base :
            Dim DefaultOpenDocuments As New List(Of String)

            'Définir les documents ouverts de base :
            DefaultOpenDocuments.Add(Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Destination files 1 and 3 are the documents expected to be open by default. File
            ' 2 is the template checked in the blank folder during PreTest.
            DefaultOpenDocuments.Add(Me.Resources.GetStringValue("File_DestinationName_3"))

            'Informer le gestionnaire de pilotage de la liste des fichiers ouverts
            My.Component.ApplicationManager.ListOfFiles = DefaultOpenDocuments

        Catch oExcAS As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_InitComplete_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oExcAS

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Pré-tests diverses (avant le saisie par l'élève !)
    ''' Verify that MEP file exists and that the file is not opened
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Exécuter les tâches communes de vérification du fichier de production
            Dim result As Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Activate application ( bring to front )
            My.Component.ApplicationManager.Activate()

            'Si le fichier MEP n'est pas ouvert :
            If Not Me.IsDocumentOpened(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), True) Then

                'Vérifier que le document est présent sur le disque (comparer avec lui-même)
                'Le mode "ErrorResult" indique pour chacun des tests s'il faut renvoyer une erreur et arrêter l'exécution ou continuer les tests 
                result = My.Component.PreTest.hasDocument(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"), Me.Resources)

                ' This runs only when the file is not open in Word. An open document is taken
                ' as present, and the disk check is skipped.
                If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return result
                End If

            End If


            'Vérifier que le template est présent sur le disque (comparer avec lui-même)
            result = My.Component.PreTest.hasTemplate(Me.Paths.SourceFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2"), Me.Resources)
            ' The template check runs whether or not the working document was open.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch oExcAS As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_PreTest_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oExcAS

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    Private Function IsDocumentOpened(ByVal sFileName As String, Optional ByVal bFullPath As Boolean = True) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsDocumentOpened")

        Dim word_document As Microsoft.Office.Interop.Word.Document = Nothing

        Try
            For Each word_document In My.Component.ApplicationManager.Application.Documents

                If bFullPath Then

                    'Move file path to Selfdrive user file path
                    Dim smovedPath = Me.Paths.formatLocalSkyDrivePath(word_document.FullName, Me.Resources)

                    ' If encoded path is the same ..
                    If Me.Paths.encodePath(smovedPath).ToLower = sFileName.ToLower Then
                        Return True
                    End If
                Else
                    ' Name holds the file name only, so in this mode a file with the same name
                    ' in another folder also counts as open.
                    If word_document.Name = sFileName Then
                        Return True
                    End If
                End If

                word_document = Nothing


            Next

            'Si le fichier MEP 6701 n'est pas ouvert => False
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Return False

        Catch oExcAS As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la v&rification d'un document ouvert du point 701", ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_isDocumentOpened_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsDocumentOpened")
            Throw oExcAS

        End Try
    End Function

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim bbEntry As Microsoft.Office.Interop.Word.BuildingBlock = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Any Result passed in by the caller is replaced. Score is only ever 0 or 100.
        result = New Plugin.Interfaces.AssignedUnit.Result

        Try

            Try

                'Si le document MEP est ouvert dans Word => FAUX
                If Me.IsDocumentOpened(Me.Resources.GetStringValue("File_DestinationName_1"), False) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    ' A failed check still returns Ready: the grade travels in result, and
                    ' ReadyState only tells the caller whether the unit can go on.
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Ouvrir le document (sauf s'il est déjà ouvert...)
                document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Visible:=False)

                ' Récupérer l'entrée d'insertion automatique 701 dans le rédactionnel
                bbEntry = Me.GetBuildingBlockEntry(document, Me.Resources)

                'S'il n'y a pas d'entrée AutoText 6701 dans le document => Pas bon
                If bbEntry Is Nothing Then
                    document.Close(False)
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' The entry text must equal Var_AutoTextName, ignoring case, either exactly or
                ' followed by one carriage return (Chr 13). Both forms pass here so that a
                ' text that differs only by that paragraph mark is not reported as
                ' Html_Response_C but falls through to the check below and gets
                ' Html_Response_B. With "abc" expected, "ABC" and "abc" & Chr(13) pass and
                ' "abcd" fails.
                If (bbEntry.Value.ToLower <> Me.Resources.GetStringValue("Var_AutoTextName").ToLower) And (bbEntry.Value.ToLower <> Me.Resources.GetStringValue("Var_AutoTextName").ToLower & Convert.ToChar(13)) Then
                    document.Close(False)
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                If bbEntry.Category.Name.ToLower <> Me.Resources.GetStringValue("Var_CategorieName").ToLower Then
                    document.Close(False)
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'S'il y a une insertion automatique, il faut vérifier qu'elle est au format texte ou texte avec mise en page. Sinon => Erreur !
                If (bbEntry.InsertOptions <> Microsoft.Office.Interop.Word.WdDocPartInsertOptions.wdInsertContent) Or (bbEntry.Value.ToLower = (Me.Resources.GetStringValue("Var_AutoTextName").ToLower & Convert.ToChar(13))) Then
                    document.Close(False)
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Si tout est correct
                document.Close(False)
                ' 100 is given only when all four checks pass, in the order A (no entry), C
                ' (text), E (category), B (insert option).
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone

            Catch oExcAS As WindowsApplicationException

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Throw

            Catch ex As Exception
                Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
                oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_Test_Error
                Trace.TraceError("Error : " & oExcAS.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Throw oExcAS

            End Try

        Finally

            ' The references are dropped whether the test returned, passed or threw.
            document = Nothing

            bbEntry = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    Private Function GetBuildingBlockEntry(ByVal document As Microsoft.Office.Interop.Word.Document, ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager) As Microsoft.Office.Interop.Word.BuildingBlock
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetBuildingBlockEntry")

        Dim bbEntry As Microsoft.Office.Interop.Word.BuildingBlock = Nothing

        Try
            ' Récupérer l'élément Maj-Tab d'insertion automatique 
            Dim blocid As Integer

            With document
                'Parcours de la liste des insertions automatiques
                For blocid = 1 To CType(.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Count
                    ' COM collections are 1-based. AttachedTemplate comes back as Object and
                    ' must be cast to Template to reach BuildingBlockEntries.
                    bbEntry = CType(.AttachedTemplate, Microsoft.Office.Interop.Word.Template).BuildingBlockEntries.Item(blocid)
                    'Si l'élément InsertionAuto porte artificiellement une fonction, c'est celui-là qu'on cherche !!!
                    If bbEntry.Type.Name.ToLower = resources.GetStringValue("Var_AutoTextField").ToLower And bbEntry.Name.ToLower = resources.GetStringValue("Var_AutoTextId").ToLower Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBuildingBlockEntry")
                        Return bbEntry
                    End If
                Next

            End With

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBuildingBlockEntry")
            Return Nothing

        Catch oExcAS As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBuildingBlockEntry")
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de l'insertion automatique du point 701", ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_getBuildingBlockEntry_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetBuildingBlockEntry")
            Throw oExcAS

        End Try

    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Execute common test complete tasks
            Dim ret As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Vérifier que  tout est OK sinon sortir
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Wait gets its own cleanup: files in the working and blank folders are
                ' closed. A failed close result takes precedence; otherwise the original Wait
                ' is returned. Any other non-Ready state is returned with no cleanup and no
                ' parameter restore.
                If ret.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    ' fermer tout les fichier avant de quiter l'UT 
                    'The following steps will try to close all opened files 
                    Dim retClose As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Resources), Resources)

                    'Vérifier que  tout est OK sinon sortir
                    If retClose.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retClose
                    End If

                    Return ret
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret

            End If

            '------------------------------
            ' Restore parameters
            '------------------------------
            'Rétablir les paramètres modifiés de l'utilisateur de Word
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Refermer le/les document Word modifiés/utilisés : retirer le fichier MEP version Production
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, OfficesApps.Word)

            'Close all docs before restoring user parameters
            ret = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Each step below runs only if the one before returned Ready. If closing the other
            ' files fails, the user parameters are not restored and the final tasks do not
            ' run.
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Rétablir les paramètres modifiés de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermer tous les documents ouverts dans le répertoire Jalralor / eleve
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.SourceFolder(Resources), Resources)
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            'Exécuter les tâches communes de fin des unités de test
            ret = My.Component.TestComplete.FinalTasks(Me.Resources)
            If ret.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

        Catch oExcAS As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oExcAS As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oExcAS.ErrorNumber = enuExceptionNumber.AU3x6701_TestComplete_Error
            Trace.TraceError("Error : " & oExcAS.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oExcAS

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

End Class
