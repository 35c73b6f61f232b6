Imports TelbeFen.Common.Configuration
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Utils
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Desktop = TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.IO

'-----------------------------------------------------------------
' Classe AU3x8710 
'
' Ce fichier contient l'ensemble des appels aux composants
' pour réaliser l'action correspondant à l'unité affectée 3x8710, 
' enregistrée dans ce travail.
'-----------------------------------------------------------------

Friend Class AU3x8710
    Inherits AssignedUnitModel

#Region "Declaration and constructor of the component"

    ' -------------------------------------
    ' Enumeration
    ' enuExceptionNumber
    '
    ' Cette énumération contient la liste des erreurs possibles
    ' ------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One consecutive number per phase, written on the wrapped exception in that phase's
        ''' catch block.
        ''' </summary>
        AU3x8710_PreInit_Error = &H4711D72    '74521970
        AU3x8710_Init_Error = &H4711D73    '74521971
        AU3x8710_InitComplete_Error = &H4711D74    '74521972
        AU3x8710_PreTest_Error = &H4711D75    '74521973
        AU3x8710_Test_Error = &H4711D76    '74521974
        AU3x8710_TestComplete_Error = &H4711D77    '74521975
    End Enum

    ' Déclaration des variables de niveau
    ' form
    Private userParameters As Tools.UserParameters
    'Document Courant
    Private document As Microsoft.Office.Interop.Word.Document = Nothing


#End Region

#Region " Propriétés "

    ' -------------------------------------
    '   Property guid
    ' -------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            ' CType fails with InvalidCastException if pioPaths holds a Paths object of
            ' another type.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = Value
        End Set

    End Property

#End Region

#Region " Méthodes PreInit, Init et InitComplete "

    ' -------------------------------------
    '   Sub PreInit 
    ' -------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Tracage du début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' PreInit type Word Paths  doit etre dans toutes les UA Word tant qu'il n'apparait pas dans le framework
            Dim RetourPreInit As AssignedUnit.ReadyState
            ' Vérifier l'environnement
            RetourPreInit = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Si Mauvais environnement retour avec le message d'erreur
            If Not RetourPreInit.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Tracage de la fin de la méthode
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return RetourPreInit
            End If

            ' Efface le dossier de travail
            FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            ' Traitement standard 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            ' userParameters is set only here; if the environment check returns early it stays
            ' Nothing, and Init and TestComplete still pass it on.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, so an error already numbered
            ' deeper down keeps its own number and stack.
            Throw
        Catch ex As Exception
            ' Erreur Non maîtrisée
            Dim wex As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8710_PreInit_Error
            ' Traces de l'erreur non prise en compte
            Trace.TraceError("Error : " & wex.ToString)

            ' Tracage de la Fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Any other exception is wrapped with this phase's number so the log shows which
            ' phase failed.
            Throw wex
        End Try

        ' Tracage de la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the environment check passed and the folder was emptied.
        Return MyBase.PreInit()
    End Function

    ' -------------------------------------
    '   Sub Init 
    ' -------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Tracage du début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oInfoFile As FileInfos
        Try
            Dim oInfoFolder As New FolderInfos

            oInfoFolder.SourceFolder = Paths.SourceFilePath
            ' Files are copied into the working folder that PreInit emptied, so the step
            ' starts from clean copies.
            oInfoFolder.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            oInfoFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oInfoFolder.FileInfosList.Add(oInfoFile)
            ' A new FileInfos is created for the data file, so the first list entry is left as
            ' it is when the variable is reused.
            oInfoFile = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            oInfoFolder.FileInfosList.Add(oInfoFile)

            ' The copy must finish before Documents.Open, which opens the copy and not the
            ' source file.
            FileSystem.FileCopy(oInfoFolder)

            'Ouverture du fichier
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, CStr(Resources.GetStringValue("File_DestinationName_1"))))
            ' InitComplete works on ActiveDocument rather than this field, so this document
            ' must be the active one when Init ends.
            document.Activate()

            My.Component.Init.ManageInitialView(Paths)
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Me.Resources, Paths)

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' Erreur Non maîtrisée
            Dim wex As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8710_Init_Error
            'Trace de l'erreur non prise en compte
            Trace.TraceError("Error : " & wex.ToString)

            ' Tracage de la Fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Runs on success and on failure; it only drops the local reference.
            oInfoFile = Nothing
        End Try

        ' Tracage de la Fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")


        Return MyBase.Init()
    End Function

    ' -------------------------------------
    '   Sub InitComplete 
    ' -------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Tracage du début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' With no document open, the whole step is skipped without an error and the base
            ' InitComplete still runs.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                'Mise à jour des champs du document
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                'Indique qu'il n'y a pas de couplage d'un document de fusion avec un 
                'fichier de données
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdNotAMergeDocument
                'Ouverture de la source de données
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(Paths.WorkingFolder(Me.Resources), Resources.GetStringValue("File_DestinationName_2")))
                'Enregistrement du document principal
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Erreur Non maîtrisée
            Dim wex As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType.ToString), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8710_InitComplete_Error
            'Trace de l'erreur non prise en compte
            Trace.TraceError("Error : " & wex.ToString)

            ' Tracage de la Fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try

        ' Tracage de la Fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Méthodes PreTest, Test et TestComplete "
    ' -------------------------------------
    '   Sub  PreTest
    ' -------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Tracage du début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Exemple : appel à la méthode "CommonTasks(Resources)" de Component/PreTest 
            Dim RetourPreTest As AssignedUnit.ReadyState
            ' Traitements standard puis traitements spécifiques 
            RetourPreTest = My.Component.PreTest.CommonTasks(Me.Resources, False)

            ' Each check returns the first result that is not ReadyComplete, and
            ' MyBase.PreTest is then not called.
            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' GetDocument runs before the other checks that take document as an argument.
            RetourPreTest = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Me.Resources, CStr(Resources.GetStringValue("File_DestinationName_1"))), Paths)

            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

            'Vérification que le document est actif
            RetourPreTest = My.Component.PreTest.IsDocumentActive(Me.Resources, document)

            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

            'Le mode d'affichage du document avant traitement est dans une vue correcte.
            RetourPreTest = My.Component.PreTest.ViewIncorrect(Me.Resources)

            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

            'Vérification que les signets de validité sont présents
            RetourPreTest = My.Component.PreTest.BookmarkExists(Me.Resources, document, New String() {"e01"})

            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

            'Vérification que le document n'est pas déjà un document fusionné
            RetourPreTest = My.Component.PreTest.isMergedDocument(Me.Resources, document)

            If Not RetourPreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return RetourPreTest
            End If

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Erreur Non maîtrisée
            Dim wex As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType.ToString), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8710_PreTest_Error
            ' Traçage l'erreur non prise en compte
            Trace.TraceError("Error : " & wex.ToString)

            ' Tracage de la Fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try

        ' Tracage de la Fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ' -------------------------------------
    '   Sub  TestComplete
    ' -------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Tracage du début de la méthode
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Exemple : 
            ' traitement standards  et traitements spécifiques 
            ' situés dans Component/TestComplete
            Dim RetourTestComplete As AssignedUnit.ReadyState
            ' traitement standards  
            RetourTestComplete = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            If Not RetourTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Files in the working folders are closed only for ReadyNotComplete; any other
                ' state returns without closing them.
                If RetourTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Fermer tous les fichiers ouverts dans les dossiers de travail
                    Dim rs As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Resources)
                    If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' If closing fails, its result is returned in place of the CommonTasks
                        ' result.
                        Return rs
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RetourTestComplete
            End If

            'Test Complete Spécifique
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            RetourTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If other files cannot be closed, the method returns before the user parameters
            ' are restored.
            If Not RetourTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RetourTestComplete
            End If

            ' User parameters are restored only after the working file and the other files are
            ' closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermer tous les fichiers ouverts dans les dossiers de travail
            RetourTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths(Me.Resources, False), Resources)

            If Not RetourTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RetourTestComplete
            End If
            'Dans le cas où le Testcomplete.Finaltack modifié,intégrer les retours dans le if.
            RetourTestComplete = My.Component.TestComplete.FinalTasks(Me.Resources)
            ' The base TestComplete runs only when FinalTasks returns ReadyComplete.
            If Not RetourTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return RetourTestComplete
            End If

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Erreur Non maîtrisée
            Dim wex As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType.ToString), ex)
            wex.ErrorNumber = enuExceptionNumber.AU3x8710_TestComplete_Error

            ' Traces de l'erreur non prise en compte
            Trace.TraceError("Error : " & wex.ToString)

            ' Tracage de la fin de la méthode
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        End Try

        ' Tracage de la fin de la méthode
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes Privées "
    '<script name="Empty" validation="yes" arguments="yes" action="Permet de savoir si la chaîne en entrée est vide ou non" return="Boolean" overload="no" exception="no" trace="no" >
    '    <TransmittedVariable mode="in" name="s" isOptional="no" type="string" action="chaîne à tester" />
    '</script>;
    Private Function Empty(s As String) As Boolean
        ' With the VB = operator on strings, Nothing compares equal to String.Empty, so
        ' Nothing also returns True.
        If s = String.Empty Then

            Return True
        End If

        Return False
    End Function

#End Region
End Class
