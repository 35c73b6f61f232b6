' Runs one Outlook exercise through the assigned-unit lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, and scores it by whether the exercise document exists in the
' working folder. The three fields hold state shared across phases. User and registry parameters
' are saved in PreInit and restored in TestComplete, and the exercise folder is created in Init,
' checked in PreTest and has its view deleted in TestComplete. Each phase calls helper steps in a
' fixed order and returns the first ReadyState that is not Ok. Unexpected exceptions are wrapped
' in a WindowsApplicationException carrying that phase's error number, while
' WindowsApplicationException itself passes through unchanged.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Outlook
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component
Imports Paths = TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools

Friend Class AU7x8109
    Inherits AssignedUnitModel


#Region "     variables et constantes         "

    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this instance in PreInit, and TestComplete reads
    ''' it back, so the same object must survive from the first phase to the last.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' The same manager creates the exercise folder under the Inbox in Init, applies its view in
    ''' InitComplete, finds it again in PreTest and deletes its view in TestComplete.
    ''' </summary>
    Private jalralorManager As New Tools.JalralorFolderManager
    Private common As New Tools.Common

#End Region

#Region "     Enumération                     "

    ''' <summary>
    ''' Enumération contenant les identificateurs des erreurs susceptibles de se produire dans la classe
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum enuExceptionNumber As Integer
        '/ Erreur PRE_INIT
        AU7x8109_PreInit_Error = 74541671
        '/ Erreur INIT
        AU7x8109_Init_Error = 74541672
        '/ Erreur INIT_COMPLETE
        AU7x8109_InitComplete_Error = 74541673
        '/ Erreur PRE_TEST
        AU7x8109_PreTest_Error = 74541674
        '/ Erreur TEST
        AU7x8109_Test_Error = 74541675
        '/ Erreur TEST_COMPLETE
        AU7x8109_TestComplete_Error = 74541676
        '/ Erreur dans la fonction IsDocumentSaved
        AU7x8109_isDocumentSaved_Error = 74541670
    End Enum

#End Region

#Region " Déclarations des propriétés   "
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with the Outlook-specific Paths type; the getter casts the base
    ''' value with CType, so a base value of another incompatible type raises InvalidCastException
    ''' on read.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return CType(MyBase.Paths, Paths)
        End Get
        Set(value As Paths)
            MyBase.Paths = value
        End Set
    End Property

#End Region

#Region "AssignedUnitModel Initialité   "

    ''' <summary>
    ''' Each check returns a ReadyState, and the first one that is not Ok is returned at once, so
    ''' later steps such as saving user parameters and opening the Inbox run only when every earlier
    ''' check passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim r = My.Component.PreInit.initAU(My.Component.Resources.AuResources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'Check de l'application
            r = My.Component.PreInit.IsValidApplication
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'Check si une boite de dialogue est ouverte
            r = My.Component.PreInit.IsDialogBoxClosed()
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            '/ Enregistrement des valeurs de la base de registres.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Enregistrement de divers paramétres
            r = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Paths)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'Test du bon compte utilisateur
            r = My.Component.PreInit.isCorrectAccount
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            My.Component.PreInit.SaveParamUser(userParameters)

            ' Shows the Inbox in a maximized explorer window before FinalTasks runs.
            common.displayExplorer(OlDefaultFolders.olFolderInbox, OlWindowState.olMaximized)

            r = My.Component.PreInit.FinalTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return r
            End If

        Catch wex As WindowsApplicationException
            ' Errors already wrapped by a helper are rethrown with a bare Throw, which keeps their
            ' error number and stack; this catch must stay above the general Exception catch, or
            ' they would be wrapped a second time with the PreInit number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_PreInit_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every check returned Ok, so the base class decides the final ready
        ' state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, then builds the exercise folder under the
    ''' Inbox, fills it with items and displays it.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim destinationFilePath As FileInfos
        Dim jalralorView As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Dim r = My.Component.Init.CommonTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return r
            End If

            'Copie du exercice dans le repertoire de travail
            Dim entries As FolderInfos = New FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.Workingfolder
            }
            ' Pairs the source file name with the destination name, both read from resources;
            ' isDocumentSaved later looks in the working folder for this same
            ' File_DestinationName_1 name.
            destinationFilePath = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            entries.FileInfosList.Add(destinationFilePath)
            ' Copies each FileInfos entry in the list from SourceFilePath into Workingfolder; only
            ' one entry is added above.
            FileSystem.FileCopy(entries, False)

            ' The new folder is created under the Inbox and is then filled with items using Paths
            ' before it is shown, so PreTest's item count depends on what createJalralorItems adds
            ' here.
            jalralorView = jalralorManager.createJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            jalralorManager.createJalralorItems(jalralorView, Paths)
            common.displayFolder(jalralorView)

            My.Component.Init.FinalTasks()

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_Init_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw wae

        Finally
            ' Runs on every exit path, including the rethrows, and only drops the local reference.
            destinationFilePath = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Applies the message view sorted by received date to the active explorer's current folder,
    ''' then calls emptyTheFolder on the working folder before the final tasks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            Dim r = My.Component.InitComplete.CommonTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return r
            End If

            'appliquer la vue inbox
            jalralorManager.applyFolderView("JALRALOR", My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder, JalralorFolderManager.viewType.messageView, JalralorFolderManager.sort.byReceivedDate, True)

            'supprimer  le working folder (outlook aura été lancé depuis le working folder)
            common.emptyTheFolder(Paths.Workingfolder)

            ' emptyTheFolder has just been called on the working folder that isDocumentSaved later
            ' checks in Test.
            r = My.Component.InitComplete.FinalTasks(True)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return r
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_InitComplete_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' The checks run in order: common tasks, an open explorer, application activation, folder
    ''' existence, item count, then the presence of the "mail-2" item. The first check that is not
    ''' Ok is returned.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim r As AssignedUnit.ReadyState

        Dim jalralorView As MAPIFolder = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            r = My.Component.PreTest.CommonTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            ''/ Test du lancement de l'interface Explorer.
            r = My.Component.PreTest.hasExplorer
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            'activation
            My.Component.ApplicationManager.Activate(False)

            'test que le dossier JALRALOR existe
            jalralorView = jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox)
            ' The folder found under the Inbox is handed to FolderExists first, so the count and
            ' item checks below run only after it reports Ok.
            r = My.Component.PreTest.FolderExists(jalralorView)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            '' Test du nombre d'éléments dans JALRALOR.
            r = My.Component.PreTest.isJalralorFolderNumberItemsCorrect(jalralorView)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            ' "mail-2" is the same resource key prefix TestComplete uses to find the attachment
            ' file name it closes in Word.
            r = My.Component.PreTest.hasCorrectItemInFolder("mail-2", jalralorView, True)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return r

            r = My.Component.PreTest.FinalTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return r
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_PreTest_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' result is replaced before the Try, so the caller's reference holds a fresh Result even if
    ''' the check throws. A missing file gives Score 0 with the Html_Response_SRF message, and a
    ''' present file gives Score 100 with HtmlWellDone. Both branches report ReadyState Ok, because
    ''' a wrong answer is a score and not a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        result = New Interfaces.AssignedUnit.Result

        Try

            If Not isDocumentSaved() Then

                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_Test_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test")


        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' If CommonTasks is not Ok, the registry is restored before returning unless the state is
    ''' ShowDialogAndWaitForManualAction, in which case it is returned with the registry untouched.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim r = My.Component.TestComplete.CommonTasks
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    'restoration des valeurs de la base de registres.
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return r
            End If

            ' Order on success: restore user parameters, close the attachment in Word, delete the
            ' folder view, restore the registry, then FinalTasks with Paths.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' The resource value of "mail-2_property_fileattachment" is itself used as a key for a
            ' second lookup. For example, if that second lookup yields "Rapport.docx", CloseFile
            ' receives "Rapport" and "WORD". Replace is case-sensitive, so "Rapport.DOCX" would be
            ' passed unchanged.
            r = My.Component.TestComplete.CloseFile(My.Component.Resources.AuResources.GetStringValue(My.Component.Resources.AuResources.GetStringValue("mail-2_property_fileattachment")).Replace(".docx", ""), "WORD")
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

            'suppression de la vue
            jalralorManager.deleteJalralorView(jalralorManager.getJalralorExerciseFolder(OlDefaultFolders.olFolderInbox))

            'restoration des valeurs de la base de registres.
            My.Component.TestComplete.RestoreRegistryValues(userParameters)

            'restore parameters touched during the installation
            r = My.Component.TestComplete.FinalTasks(Paths)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return r
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_TestComplete_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Méhodes privées"

    ''' <summary>
    ''' Returns True only when Workingfolder combined with the File_DestinationName_1 resource value
    ''' names an existing file. File.Exists returns False instead of throwing on a bad or
    ''' inaccessible path, so the catches here mostly cover the resource lookup and Path.Combine,
    ''' which throws if either part is Nothing.
    ''' </summary>
    Public Function isDocumentSaved() As Boolean

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isDocumentSaved")

        Try

            If Not IO.File.Exists(IO.Path.Combine(Paths.Workingfolder, _
                                           My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))) Then
                ' This early return skips the closing trace below, so only the True path logs the
                ' end of isDocumentSaved.
                Return False
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")
            Throw

        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase isDocumentSaved de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = AU7x8109.enuExceptionNumber.AU7x8109_isDocumentSaved_Error

            Trace.TraceError("Error : " & wae.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")

            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "isDocumentSaved")

        ' Reaching this line means the file existed, and Test turns this into a score of 100.
        Return True

    End Function

#End Region

End Class
