Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Jalralor

''' <summary>
''' Grades one exercise step across the phases below. Init copies and opens the practice workbook.
''' InitComplete adds comments and selections and records the sheets. PreTest checks that the
''' workbook still matches that state. Test grades the COUNTIF in B81 and the SUMIF in B82 for
''' "liverpool" on the second sheet. TestComplete closes files and restores user settings. Each
''' phase relies on state left by the earlier ones in this instance.
''' </summary>
Friend Class AU4x8706
    Inherits AssignedUnitModel

#Region " --- Declaration des variables, objet, classes, fichiers --- "

    ''' <summary>
    ''' Captured in PreInit and handed back to RestoreUserParameters in TestComplete. It stays unset
    ''' when PreInit returns early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the comment cells, selections and sheet layout recorded in InitComplete, which PreTest
    ''' compares against. Both phases must use the same instance.
    ''' </summary>
    Private workbookManager As New WorkbookManager

#End Region

#Region " --- Declaration des constantes, Enumerations et Evenements --- "

    ''' <summary>
    ''' Each member numbers the exceptions wrapped in one phase or check. The values must stay
    ''' distinct, because the number is what tells the phases apart in traces.
    ''' </summary>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' Erreurs rencontrées durant la phase de PreInit du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_PreInit_Error = 64510494
        ''' <summary>
        ''' Erreurs rencontrées durant la phase de Init du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_Init_Error = 64510496

        ''' <summary>
        ''' Erreurs rencontrées durant la phase de InitComplete du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_InitComplete_Error = 64510498

        ''' <summary>
        ''' Erreurs rencontrées durant la phase de PreTest du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_PreTest_Error = 64510499

        ''' <summary>
        ''' Erreurs rencontrées durant la phase de Test du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_Test_Error = 64510500

        ''' <summary>
        ''' Erreurs rencontrées durant la phase de TestComplete du composant
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_TestComplete_Error = 64510501

        ''' <summary>
        ''' Erreurs rencontrées dans la fonction checkCellB81content
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_checkCellB81content_Error = 64510502

        ''' <summary>
        ''' Erreurs rencontrées dans la fonction checkCellB82content
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8706_checkCellB82content_Error = 64510503

    End Enum

#End Region

#Region " --- Declaration des procedures et fonctions --- "

#Region " --- Accesseurs --- "

    ''' <summary>
    ''' Retourne l'identifiant du composant
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Retourne ou affecte l'association valeur/nom du chemin des différents fichier à utiliser
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " --- Accesseurs partagés --- "

    ''' <summary>
    ''' Retourne l'état de préparation du composant
    ''' </summary>
    ''' <returns>l'état de préparation d'exécution du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'Verifie si l'application office demandée est compatible
            Dim newReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Returns before the user parameters are saved whenever the application check is not
            ' Ok.
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                'Retourne le résultat de la fonction IsValidApplication
                Return newReadyState
            End If

            'Recupere le nom du processus de l'application
            Dim applName As String = Me.Resources.ApplicationProcessName
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            'Initialise des variables communes
            My.Component.PreInit.CommonTasks(applName, oAU101)
            'Enregistre les parametres Utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Recupere l'erreur et la remonte
            Throw
        Catch ex As Exception
            'Ajoute la description de l'erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' Only exceptions that are not already WindowsApplicationException are wrapped. This
            ' number therefore marks the phase where an unexpected error surfaced, while errors
            ' that were already wrapped keep their own number.
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_PreInit_Error

            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Recupere l'erreur et la remonte
            Throw exWindowsApplicationException
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        'Retourne le resultat de la fonction mere
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Retourne l'état d'initialisation du composant
    ''' </summary>
    ''' <returns>Renvoi l'état d'initialisation du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim csFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Instanciation de ressources necessaires
            Dim csFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Me.Resources)}
            csFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            csFolderInfos.FileInfosList.Add(csFileInfos)
            ' The file is copied first, so the workbook opened below is the copy in the
            ' destination folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(csFolderInfos)

            Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
            ' The copy is opened under its destination name, which is the same name PreTest uses
            ' to find it and to check whether it is hidden.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            oWorkbook.Activate()
            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            'Effectue plusieurs taches speficique à la fin de la phase Init()
            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            'Recupere l'erreur et la remonte
            Throw
        Catch ex As Exception
            'Ajoute la description de l'erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_Init_Error
            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            'Recupere l'erreur et la remonte
            Throw exWindowsApplicationException
        Finally
            csFileInfos = Nothing
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Effectue des actions sur le fichier d'application dont celles listées dans un erxtrainte de type CommentExtrainte, ActiveExtrainte
    ''' </summary>
    ''' <returns>l'état de préparation d'exécution du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim cwbWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            cwbWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Ajouter taches pour completer l'init --------------------------------------------------------------------------------------------------------
            With workbookManager.CommentCells
                .Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                .Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, cwbWorkbook, workbookManager.CommentCells)

            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                .Add(New KeyValuePair(Of Integer, String)(2, "F78"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, cwbWorkbook, workbookManager.ActiveCells)

            My.Component.ApplicationManager.Application.ActiveWindow.ScrollRow = 62

            'Initialiser le nombre de sheets dans le workbooks
            workbookManager.SheetsCount = cwbWorkbook.Sheets.Count

            'Initialiser les noms des sheets
            For i As Integer = 1 To cwbWorkbook.Sheets.Count
                ' Sheets is 1-based in Excel. Names are appended and never cleared, so the list
                ' matches the workbook only if InitComplete runs once per instance.
                workbookManager.SheetsNames.Add(CType(cwbWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saving now writes the added comments and selections into the working copy.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            'Recupere l'erreur et la remonte
            Throw
        Catch ex As Exception
            'Ajoute la description de l'erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_InitComplete_Error
            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            'Recupere l'erreur et la remonte
            Throw exWindowsApplicationException
        Finally
            cwbWorkbook = Nothing
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Retourne l'état de préparation d'execution du composant
    ''' </summary>
    ''' <returns>Renvoi l'état de faisabilité d'exécution du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim newReadyState As AssignedUnit.ReadyState
        Dim wkWorkbookApp As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            'Effectue les taches communes de la phase PreTest
            newReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below returns the first non-Ok state and skips the rest, so their order
            ' decides which message the learner sees first.
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction CommonTasks
                Return newReadyState
            End If

            'Verifie la presence de l'application puis l'active et l'affiche au 1er plan 
            My.Component.ApplicationManager.Activate()

            'Verifie que l'application n'est pas en mode EditInPlace 
            newReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsInEditMode
                Return newReadyState
            End If

            newReadyState = My.Component.PreTest.GetWorkBook(Resources, wkWorkbookApp, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction GetWorkBook
                Return newReadyState
            End If

            newReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsWorkBookHide
                Return newReadyState
            End If

            'Verifie si le workbook est actif
            newReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wkWorkbookApp)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsWorkBookActive
                Return newReadyState
            End If

            'Verifier le nombre de Sheets
            newReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wkWorkbookApp, workbookManager.SheetsCount)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsSheetNumberOK
                Return newReadyState
            End If

            'Verifier les noms des Sheets
            newReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wkWorkbookApp, workbookManager.SheetsNames)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsSheetsNameOK
                Return newReadyState
            End If

            'Verifie que la sheet est active
            newReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(wkWorkbookApp.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsSheetActive
                Return newReadyState
            End If

            '------------------------------Comment Extraintes---------------------------------
            newReadyState = My.Component.PreTest.IsCommentOK(Resources, wkWorkbookApp, workbookManager.CommentCells)
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsCommentOK
                Return newReadyState
            End If
            '--------------------------------------------------------------------------------------


            '------------------------------Active Cell Extraintes---------------------------------

            newReadyState = My.Component.PreTest.IsValidCell(Resources, CType(wkWorkbookApp.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), {"C33:C77", "E33:E77"})
            If newReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                'Retourne le résultat de la fonction IsValidCell
                Return newReadyState
            End If
            '-------------------------------------------------------------------------------------


        Catch exWindowsApplicationException As WindowsApplicationException
            'Spécialise l'erreur et la remonte
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Cree une nouvelle erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_PreTest_Error
            'Trace l'erreur 
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            'Spécialise et remonte l'erreur
            Throw exWindowsApplicationException
        Finally
            wkWorkbookApp = Nothing
        End Try

        'Retourne le résultat de la fonction mere
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test si le contenu des cellules de la sheet passée en argument sont correctes
    ''' </summary>
    ''' <returns>l'état de préparation du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wkSheetApp As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' result is replaced on entry, so whatever the caller passed in is discarded.
        result = New AssignedUnit.Result
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            'Pour tester les extraintes
            wkSheetApp = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)
            ' A failed cell still counts as a completed run. The unit returns Ok and the grade is
            ' carried in result, which the check has already set to score 0 with its message. B82
            ' is checked only once B81 passes, so the learner sees one message at a time.
            If checkCellB81content(result, wkSheetApp) = False Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", result.Message)
                'Indique que le composant a ete execute
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If checkCellB82content(result, wkSheetApp) = False Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", result.Message)
                'Indique que le composant a ete execute
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when both cells pass; no partial score is ever set.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exWindowsApplicationException As WindowsApplicationException
            'Affecte une erreur generique
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            'Cree une nouvelle erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_Test_Error
            'Trace l'erreur 
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            'Affecte et remonte l'erreur
            Throw exWindowsApplicationException
        Finally
            wkSheetApp = Nothing
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        'Indique que le composant est pret
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Retourne l'état d'execution du composant
    ''' </summary>
    ''' <returns>l'état d'exécution du composant</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim NewReadyState As AssignedUnit.ReadyState
            NewReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If NewReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On an error state, files still open from the exercise folders are closed. If
                ' that close also fails, its state is returned in place of the original error.
                If NewReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'S'il y a erreur pendant le test, on fait le nécessaire pour que les fichiers des dossiers de l'exercice soient fermés
                    Dim NewReadyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If NewReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin de la trace
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return NewReadyState2
                    End If

                End If

                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                'Retourne le résultat de la fonction CommonTasks
                Return NewReadyState
            End If
            ' Cleanup stops here, with files left open, whenever IsInEditMode reports a non-Ok
            ' state.
            NewReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If NewReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                'Retourne le résultat de la fonction IsInEditMode
                Return NewReadyState
            End If

            'On ferme le fichier de travail en silence sinon il y aura le dialogue "modification sera perdue"
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'On ferme tous les autres fichiers Excel ouverts
            NewReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If NewReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return NewReadyState
            End If


            'On restaure les options d'Excel dans l'état d'avant l'exécution de l'exercice
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'S'il reste des fichiers Excel ouverts depuis le dossier exercices, on les ferme aprés avoir restauré les paramètres 
            NewReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If NewReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin de la trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return NewReadyState
            End If

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Cree une nouvelle erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_TestComplete_Error
            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            'Affecte et remonte l'erreur
            Throw exWindowsApplicationException
        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Vérifie que le contenu de la cellule B81 est correcte
    ''' </summary>
    ''' <remarks></remarks>
    Private Function checkCellB81content(ByRef result As AssignedUnit.Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cbcRangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim thirdRangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cdCommon As New AssignedUnits.Tools.Common
        Dim myFormula As String = String.Empty
        Dim thirdArgExists As Boolean = False
        Dim countifFunction As String = String.Empty

        'Debut de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkCellB81content")

        Try
            cbcRangeCell = sheet.Range("B81")
            'Vérifie si la cellule courante contient une formule
            If Not CBool(cbcRangeCell.HasFormula) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", "B81")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_SRF")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Vérifie si la formule contenu dans la cellule courante retourne un message d'erreur
            If cdCommon.IsXLCVErr(cbcRangeCell) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", "B81")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_B")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Recupéres la formule et la simplifie et modifie en minuscule 
            myFormula = cdCommon.SimplifiedSigns(cbcRangeCell.Formula.ToString.ToLower)
            'Supprime le signe $ de la formule
            myFormula = myFormula.Replace("$", "")
            ' The name comes from the current thread's language and is lower-cased like the
            ' formula, so the search ignores case.
            countifFunction = Tools.ResourceManager.GetCountifFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower
            'Verifie si la fonction COUNTIF existe dans le formule contenue dans la cellule courante
            Dim i As Integer = myFormula.IndexOf(countifFunction)
            If i = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C").Replace("#1", "B81")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_C")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Verifie si la fonction COUNTIF n'est pas imbriquee dans la formule contenue dans la cellule courante
            If i <> myFormula.LastIndexOf(countifFunction) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I").Replace("#1", "B81")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_I")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Recupere la fonction COUNTIF et ses les arguments
            Dim posLastParenthesis As Integer = myFormula.IndexOf(")", i) + 1
            ' The call is cut at the first closing bracket after the function name, so only the
            ' COUNTIF call itself is kept. For =countif(c33:c77,"liverpool") the index i is 1 and
            ' the cut ends at 29, so countifF is the 28 characters after the equals sign.
            Dim countifF As String = myFormula.Substring(i, posLastParenthesis - i)
            ' The checks below assume the first piece keeps the function name and opening bracket,
            ' and the last piece keeps the closing bracket.
            Dim tbFunctionArgs() As String = cdCommon.getArgsFunction(countifF, "")
            'Analyse les arguments de la fonction COUNTIF

            'Verifie si le 1er argument en d'autre termes s'il fait reference aux cellules contenant les noms des équipes
            If tbFunctionArgs(0).Substring(countifFunction.Length + 1) <> "c33:c77" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_D")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Vérifie si le second argument est la valeur attendue
            If tbFunctionArgs(1) = Convert.ToChar(34) & "liverpool" & Convert.ToChar(34) & ")" Then
                thirdArgExists = True
            End If

            If thirdArgExists = False Then
                Try
                    ' When the criterion is not the literal, it is treated as a cell reference
                    ' after its trailing bracket is dropped. A reference Excel cannot resolve
                    ' throws, and the inner handler turns that into a failed check instead of an
                    ' error. An empty cell also leaves the check failed. The displayed text is
                    ' compared in lower case, so a cell showing Liverpool passes.
                    thirdRangeCell = sheet.Range(tbFunctionArgs(1).Substring(0, tbFunctionArgs(1).Length - 1))
                    'Verifie si la formule contenue dans la cellule contient une valeur 
                    If thirdRangeCell.Value() Is Nothing = False Then
                        'Verifie si la valeur contenue dans la cellule correspond à la valeur spécifiée
                        If thirdRangeCell.Text.ToString.ToLower = "liverpool" Then
                            thirdArgExists = True
                        Else
                            thirdArgExists = False
                        End If
                    End If
                Catch ex As Exception
                    thirdArgExists = False
                End Try
            End If
            If thirdArgExists = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_E")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Verifie si le contenu et la place de la fonction countif ne soit pas modifies
            If myFormula.ToLower <> "=" & countifF.ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I").Replace("#1", "B81")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "Html_Response_I")
                'Indique que ce test n'est pas réussi
                Return False
            End If

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content")
            'Repercute l'erreur 
            Throw
        Catch ex As Exception
            'Ajoute la description de l'erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_checkCellB81content_Error
            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content")
            'Affecte et remonte l'erreur
            Throw exWindowsApplicationException
        Finally
            cbcRangeCell = Nothing
            thirdRangeCell = Nothing
            cdCommon = Nothing
        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB81content", "True")
        'Indique que ce test est réussi
        Return True
    End Function

    ''' <summary>
    ''' Vérifie que le contenu de la cellule B82 est correcte
    ''' </summary>
    ''' <remarks></remarks>
    Private Function checkCellB82content(ByRef result As AssignedUnit.Result, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cbcRangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim thirdRangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cdCommon As New AssignedUnits.Tools.Common
        Dim myFormula As String = String.Empty
        Dim thirdArgExists As Boolean = False
        Dim sumifFunction As String = String.Empty

        'Debut de la trace
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "checkCellB82content")

        Try
            cbcRangeCell = sheet.Range("B82")
            'Vérifie si la cellule courante contient une formule
            If Not CBool(cbcRangeCell.HasFormula) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF").Replace("#1", "B82")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_SRF")

                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Vérifie si la formule contenu dans la cellule courante retourne un message d'erreur
            If cdCommon.IsXLCVErr(cbcRangeCell) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", "B82")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_B")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Recupéres la formule et la simplifie et modifie en minuscule 
            myFormula = cdCommon.SimplifiedSigns(cbcRangeCell.Formula.ToString.ToLower)
            'Supprime le signe $ de la formule
            myFormula = myFormula.Replace("$", "")
            sumifFunction = Tools.ResourceManager.GetSumifFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower
            'Verifie si la fonction SUMIF existe dans le formule contenue dans la cellule courante
            Dim i As Integer = myFormula.IndexOf(sumifFunction)
            If i = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C").Replace("#1", "B82")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_C")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Verifie si la fonction SUMIF n'est pas imbriquee dans la formule contenue dans la cellule courante
            If i <> myFormula.LastIndexOf(sumifFunction) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I").Replace("#1", "B82")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_I")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Recupere la fonction SUMIF
            Dim posLastParenthesis As Integer = myFormula.IndexOf(")", i) + 1
            ' The call is cut at the first closing bracket, as for B81. For
            ' =sumif(c33:c77,"liverpool",e33:e77) the cut keeps everything after the equals sign.
            ' The pieces are then "sumif(c33:c77", the quoted criterion and "e33:e77)".
            Dim sumifF As String = myFormula.Substring(i, posLastParenthesis - i)
            'Recupere les arguments de la fonction
            Dim tbFunctionArgs() As String = cdCommon.getArgsFunction(sumifF, "")
            'Analyse les arguments de la fonction SUMIF

            'Verifie si le 1er argument en d'autre termes s'il fait reference aux cellules contenant les noms des équipes
            If tbFunctionArgs(0).Substring(sumifFunction.Length + 1) <> "c33:c77" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_F")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Vérifie si le second argument est la valeur attendue
            If tbFunctionArgs(1) = Convert.ToChar(34) & "liverpool" & Convert.ToChar(34) Then
                thirdArgExists = True
            End If

            If thirdArgExists = False Then
                Try
                    ' The whole argument is used as a cell reference. A reference that cannot be
                    ' resolved throws and is caught as a failed check, and an empty cell also
                    ' fails.
                    thirdRangeCell = sheet.Range(tbFunctionArgs(1).Substring(0, tbFunctionArgs(1).Length), System.Reflection.Missing.Value)
                    'Verifie si la formule contenue dans la cellule contient une valeur 
                    If thirdRangeCell.Value() Is Nothing = False Then
                        'Verifie si la valeur contenue dans la cellule correspond à la valeur spécifiée
                        If thirdRangeCell.Text.ToString.ToLower = "liverpool" Then
                            thirdArgExists = True
                        Else
                            thirdArgExists = False
                        End If
                    End If
                Catch ex As Exception
                    thirdArgExists = False
                End Try
            End If

            If thirdArgExists = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_G")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Verifie si le 3è argument fait reference aux cellules contenant les heures des équipes 
            If tbFunctionArgs(2) <> "e33)" And tbFunctionArgs(2) <> "e33:e77)" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_H")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_H")
                'Indique que ce test n'est pas réussi
                Return False
            End If

            'Verifie si le contenu et la place de la fonction sumif ne soit pas modifies
            If myFormula.ToLower <> "=" & sumifF.ToLower Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_I").Replace("#1", "B82")
                'Fin de la trace
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "Html_Response_I")
                'Indique que ce test n'est pas réussi
                Return False
            End If

        Catch exWindowsApplicationException As WindowsApplicationException
            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content")
            'Repercute l'erreur 
            Throw
        Catch ex As Exception
            'Ajoute la description de l'erreur
            Dim exWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8706_checkCellB82content_Error
            'Trace l'erreur
            System.Diagnostics.Trace.TraceError("Error : " & exWindowsApplicationException.ToString())
            'Fin de la trace
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content")
            'Affecte et remonte l'erreur
            Throw exWindowsApplicationException
        Finally
            thirdRangeCell = Nothing
            cbcRangeCell = Nothing
            cdCommon = Nothing
        End Try

        'Fin de la trace
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "checkCellB82content", "True")
        'Indique que ce test est réussi
        Return True
    End Function


#End Region


#End Region

End Class
