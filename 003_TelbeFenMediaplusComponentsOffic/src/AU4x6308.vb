#Region "Imports"
Imports System.Collections.ObjectModel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions

#End Region

Friend Class AU4x6308
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Captured in PreInit after Excel's process has been ended. Restored in TestComplete only
    ''' after the working file and the other files are closed.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Filled by InitComplete and read by PreTest, Test and IsCorrectList. TestComplete sets it
    ''' to Nothing once it has got through, so no phase may use it afterwards.
    ''' </summary>
    Private workbookManager As New WorkbookManager()

#End Region

#Region "Overrides"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Properties"

    Protected Property Paths() As V2013.Excel.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As V2013.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' The application check runs first, then Excel's process is ended, then user parameters
    ''' are saved. A failed check returns its state before anything is closed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

#Region "Declarations"

        Dim enuReadyState As ReadyState 'Etat de retour

#End Region

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Every exit from this Try ends the trace exactly once. A WindowsApplicationException
        ' passes through unchanged, and any other exception is wrapped with this phase's error
        ' number.
        Try
            'Test si l'application est valide
            enuReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            'L'application n'est pas une bonne application
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'Application Excel
            'On récupère le nom du processus à tuer
            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName
            'On tue Excel
            My.Component.PreInit.CommonTasks(strApplicationProcessName, Nothing)

            'Sauvegarde des paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_PreInit_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            'On lance l'exception
            Throw jalralorException

        End Try

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded. A non-OK state or an exception skips
        ' the base phase.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As ReadyState

#Region "Declarations"

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objFileInfos As FileInfos
        Dim objFolderInfos As FolderInfos

#End Region

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Initialisation des objets
            objFolderInfos = New FolderInfos
            'Init des propriétés
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' Paths(Resources) is the working folder. The source file is copied there under
            ' File_DestinationName_1, and this class opens, tests and closes only that copy.
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            objFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            'Ajout à la liste
            objFolderInfos.FileInfosList.Add(objFileInfos)
            'Appel de la fonction
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)


            'Ouverture du classeur
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Workbook exposes both an Activate method and an Activate event, so the call goes
            ' through _Workbook to reach the method.
            CType(objWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            'On maximise la fenêtre du classeur
            If Not objWorkbook Is Nothing Then
                ' ActiveWindow is the window of the workbook activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches finales avant la construction de l'application
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_Init_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            'On lance l'exception
            Throw jalralorException

        Finally

            'Libération des objets
            objWorkbook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing

        End Try

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As ReadyState

#Region "Déclarations"

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

#End Region

        ' Records the baseline that PreTest checks later: the comment in N22, the active cell
        ' C19, the sheet count and the sheet names in workbook order.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Compteurs
            Dim intIndex As Integer

            Try

                'On récupère le classeur courant
                objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Récupèration des cellules commentées
                Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))

                'Mise en place des commentaires
                My.Component.InitComplete.CreateComment(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)

                'Récupèration des cellules activés
                Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C19"))

                'Mise en place des cellules actives
                My.Component.InitComplete.ActiveCell(Me.Resources, objWorkBook, Me.workbookManager.ActiveCells)

                'Récupèration du nombre de feuilles
                Me.workbookManager.SheetsCount = objWorkBook.Sheets.Count()

                'Récupèration du nom des feuilles
                For intIndex = 1 To objWorkBook.Sheets.Count()
                    'Ajout du nom de la feuille
                    Me.workbookManager.SheetsNames.Add(CType(objWorkBook.Sheets(intIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next

                ' Sheet indexes in Excel start at 1, so SheetsNames(0) holds the first sheet's
                ' name. Saving writes the comment and active cell set above into the working
                ' copy. The sheet count and names are taken after that setup, so PreTest
                ' compares against this state.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch jalralorExceptions As WindowsApplicationException
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                'On remonte l'exception
                Throw

            Catch jalralorExceptions As System.Exception
                'Création exception
                Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, jalralorExceptions)
                jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_InitComplete_Error)

                'Ajout trace
                Trace.TraceError("Error : " & jalralorException.ToString())

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                'On lance l'exception
                Throw jalralorException

            End Try

        Finally

            'On libère la mémoire
            objWorkBook = Nothing

        End Try

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Each check returns the first non-OK state unchanged, so only one reason is reported at a
    ''' time. The workbook checks compare the file with the baseline recorded in InitComplete.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        '*********************************************************************
        '**          Initialisations avant la phase d'auto-évaluation       **
        '*********************************************************************

#Region "Declarations"

        Dim objState As ReadyState
        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

#End Region

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            objState = My.Component.PreTest.CommonTasks(Me.Resources)

            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On passe l'application au premier plan
            My.Component.ApplicationManager.Activate()

            objState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On récupère le classeur
            objState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On vérifie que la feuille de travail soit bien visible
            objState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On vérifie que la feuille de travail soit la feuille active
            objState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkBook)
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On vérifie que le nombre de feuilles soit le bon
            objState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsCount)
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On vérifie que le nom des feuilles soient bons
            objState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsNames)
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

            'On vérifie que les commentaires initiaux soient toujours présents
            objState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                'On retourne l'information comme quoi il n'est pas possible de continuer
                Return objState
            End If

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_PreTest_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            'On lance l'exception
            Throw jalralorException

        Finally

            'On libère la mémoire
            objWorkBook = Nothing

        End Try
        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Grades the first sheet by position. It relies on the active workbook being the working
    ''' file, which PreTest checked with IsWorkBookActive. result is replaced before the Try, so
    ''' a result passed in by the caller is never reused.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        '*********************************************************************
        '**                  Phase d'auto-évaluation de l'unité             **
        '*********************************************************************

#Region "Declarations"

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim objValidation As Microsoft.Office.Interop.Excel.Validation = Nothing

#End Region

        'Initialisation du résultat
        result = New Interfaces.AssignedUnit.Result()

        'Récupération du classeur
        objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            '*********************************************************************
            '**                  Test de la plage à valider                       **
            '*********************************************************************

            'Récupèration de la feuille de travail
            objWorkSheet = objWorkBook.Sheets(1)

            'Récupère la plage de cellules
            objRange = objWorkSheet.Range("M4:M18")

            'On vérifie qu'il y a une validation dans la cellule
            If Not Me.HasCriteriaValidation(objRange) Then
                ' A failing answer still returns an OK ready state. The score and message
                ' carry the verdict, and only an exception marks the run itself as failed.
                ' Checks run in a fixed order, and the first one that fails chooses the
                ' message.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                'On retourne l'information qu'il n'y a pas de validation de donnée
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reaching here means all of M4:M18 shares one validation, so the object read from
            ' the whole range describes every cell.
            objValidation = objRange.Validation

            'Vérification du type des données
            If objValidation.Type <> Microsoft.Office.Interop.Excel.XlDVType.xlValidateList Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                'On retourne l'information qu'il n'y a pas une bonne validation
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la validation
            If Not Me.IsCorrectList(objValidation) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                'On retourne l'information qu'il n'y a pas une bonne validation
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Récupération du message d'erreur
            If objValidation.ErrorMessage = String.Empty Then
                ' An empty error message and a hidden error alert both give Html_Response_C.
                ' Both conditions must hold for a score of 100.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                'On retourne l'information qu'il n'y a pas de message d'erreur
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Récupération de l'état de l'affichage du message d'erreur
            If Not objValidation.ShowError Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                'On retourne l'information qu'il n'y a pas de message d'erreur
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            '*********************************************************************
            '**                  Test des autres cases a Evaluer            **
            '*********************************************************************


            For Each strCell As String In New String() {"L4", "M3", "M19", "N4"}
                'Récupère la plage de la cellule
                objRange = objWorkSheet.Range(strCell)

                'Analyse de la cellule
                If Not Me.IsCorrectArea(objRange) Then
                    ' The four cells sit directly left of, above, below and right of M4:M18:
                    ' L4, M3, M19 and N4. Only the top row's side neighbours are checked. Any
                    ' of them holding the full expected validation means the rule reaches
                    ' beyond the range.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_E")

                    'Ajout trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    'On retourne l'information que la validation déborde de la plage
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_Test_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            'On lance l'exception
            Throw jalralorException

        Finally

            'On libère la mémoire
            objWorkBook = Nothing
            objWorkSheet = Nothing
            objRange = Nothing
            objValidation = Nothing

        End Try
        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Steps run in this order: working file, other files, user parameters, then everything
    ''' left in the folders. In edit mode the method stops before closing the working file.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        '*********************************************************************
        '**                          Sécurisation de l'unité                **
        '*********************************************************************

#Region "Declarations"

        Dim objState As ReadyState

#End Region

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            objState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Test si on peut continuer
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                'Sur une autre erreur qu'une erreur sur la validation du test
                If objState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Only a KO state leads to closing all files here. Other non-OK states
                    ' return without closing anything, and a failed close replaces the
                    ' original state.
                    Dim objCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    'test 'C2014022700003
                    'si la fermeture renvoie une erreur on garde cette erreur pour affichage
                    If objCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Ajout trace
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return (objCloseState)
                    End If

                End If

                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'On peut s'arrêter
                Return objState
            End If

            'Si l'application est en mode Edition (si l'utilisateur a depublié le test par exemple)
            objState = My.Component.PreTest.IsInEditMode(Me.Resources)

            'Test si on peut continuer
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'On peut s'arrêter
                Return objState
            End If

            'Fermeture du classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des autres fichiers
            objState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            'On peut s'arrêter
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'On peut s'arrêter
                Return objState
            End If

            'On restaure les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Runs after the user parameters are restored. A non-OK result here is returned
            ' even though the restore has already happened.
            objState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            'test 'C2014022700003
            If objState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                'On peut s'arrêter
                Return objState
            End If

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_TestComplete_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            'On lance l'exception
            Throw jalralorException

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'On libère la mémoire
        Me.workbookManager = Nothing

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns True only when the range has a validation with a real criterion. The "any value"
    ''' type, which can only show an input message, counts as none.
    ''' </summary>
    Private Function HasCriteriaValidation(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
        '************************************************************************
        '* Cette fonction retourne si la plage de données possède une validation
        '************************************************************************

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCriteriaValidation")

        Try

            'On va chercher si il y a une validation
            Dim validationXlDVType As Integer

            Try

                ' Excel raises an error when Type is read on a range with no validation, or on
                ' a multi-cell range whose cells do not share one validation. Both cases count
                ' as no validation here. So a True result for M4:M18 means every cell in it
                ' carries the same rule.
                validationXlDVType = range.Validation.Type

            Catch ex As System.Exception
                'Il a une erreur lors de l'appel
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "False")

                'Pas de Validation de données
                Return False
            End Try

            'Vérifie si il y a une validation de données
            If validationXlDVType = Microsoft.Office.Interop.Excel.XlDVType.xlValidateInputOnly Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "False")

                'Pas de Validation de données
                Return False
            End If

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCriteriaValidation du point : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_HasCriteriaValidation_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation")

            'On lance l'exception
            Throw jalralorException

        End Try

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "True")

        Return True

    End Function

    ''' <summary>
    ''' Formula1 holds either a cell reference after an equals sign, looked up on the sheet
    ''' whose name was recorded first at InitComplete, or the typed items themselves. A
    ''' reference must cover exactly seven cells, and this is checked before any cell is read.
    ''' SheetsNames must already be filled, which InitComplete does.
    ''' </summary>
    Private Function IsCorrectList(ByVal validation As Microsoft.Office.Interop.Excel.Validation) As Boolean

        'Ajout trace
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectList")

        'Liste des validations
        Dim listValidation As New List(Of String)

        Try

            'Si la validation commence par un signe égal
            If validation.Formula1.StartsWith("=") Then
                'Le contenu est dans la validation -> on va vérifier chaque cellule
                Dim strCell As String = validation.Formula1.Substring(1)

                'Récupère la plage de la cellule
                Dim objRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(Me.workbookManager.SheetsNames(0)), Microsoft.Office.Interop.Excel.Worksheet).Range(strCell)

                'Vérifie qu'il y a bien sept lignes
                If objRange.Count <> 7 Then
                    'Ajout trace
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "False")

                    'Il n'y a pas sept lignes - Ce n'est pas le contenu
                    Return False
                End If

                ' An empty source cell gives an empty entry, so the list fails the letter check.
                ' Cell values are lowercased, so "A" in a cell matches "a".
                Dim objCell As Microsoft.Office.Interop.Excel.Range
                'Parcours des cellules
                For Each objCell In objRange
                    'Ajout de la valeur dans la collection
                    listValidation.Add(Convert.ToString(objCell.Value).ToLower)
                Next

            Else
                'le contenu est renseigné directement
                Dim objCultureInfo As New Globalization.CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)

                ' A typed list is split on the list separator of the culture Excel started
                ' with, not the current thread culture. With ";" as separator, "a;b;c;d;e;f;g"
                ' gives seven entries. Only the first character of the separator is used.
                listValidation.AddRange(validation.Formula1.ToLower.Split(CChar(objCultureInfo.TextInfo.ListSeparator)))

            End If

            'On vérifie que l'on a bien sept lignes
            If listValidation.Count <> 7 Then
                'Ajout trace
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "False")

                'Le nombre de lignes n'est pas bon
                Return False
            End If

            'On parcourt pour contrôler que l'on a bien toutes les lettres
            Dim intIndex As Integer
            ' Together with the count check above, this accepts exactly the seven letters a to
            ' g, in any order. Seven entries that contain all seven distinct letters leave no
            ' room for a duplicate or an extra value. Entries are compared after lowercasing
            ' but without trimming, so "A;B;C;D;E;F;G" matches while an entry " b" with a
            ' leading space does not.
            For intIndex = Asc("a"c) To Asc("g"c)
                'On vérifie que la valeur existe dans la collection
                If Not listValidation.Contains(Convert.ToChar(intIndex)) Then
                    Return False
                End If
            Next

        Catch jalralorExceptions As WindowsApplicationException
            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList")

            'On remonte l'exception
            Throw

        Catch jalralorExceptions As System.Exception
            'Création exception
            Dim jalralorException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsCorrectList du point : " & Me.GetType.ToString, jalralorExceptions)
            jalralorException.ErrorNumber = CInt(enuExceptionNumber.AU4x6308_IsCorrectList_Error)

            'Ajout trace
            Trace.TraceError("Error : " & jalralorException.ToString())

            'Ajout trace
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList")

            'On lance l'exception
            Throw jalralorException

        Finally

            'Libération de la liste de validation
            listValidation.Clear()
            listValidation = Nothing

        End Try

        'Ajout trace
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "True")

        Return True

    End Function

    ''' <summary>
    ''' Returns False only when the cell carries the complete expected validation: a list of a
    ''' to g with a non-empty error message and the alert shown. Any other validation, a partial
    ''' one, or none returns True, so a neighbour with a different rule still passes. Errors
    ''' raised while reading the cell are not caught here and reach Test.
    ''' </summary>
    Private Function IsCorrectArea(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean

        Dim validation As Microsoft.Office.Interop.Excel.Validation = Nothing

        'On vérifie si la plage de données possède une validation
        If Not Me.HasCriteriaValidation(range) Then
            'Pas de Validation de données
            Return True
        End If

        validation = range.Validation

        'Vérification du type des données
        If validation.Type <> Microsoft.Office.Interop.Excel.XlDVType.xlValidateList Then
            'Pas de Validation de données
            Return True
        End If

        'Vérification de la validation
        If Not Me.IsCorrectList(validation) Then
            'Validation incorrect
            Return True
        End If

        'Récupération du message d'erreur
        If validation.ErrorMessage = String.Empty Then
            'Pas de message personnalisé
            Return True
        End If

        'Récupération de l'état de l'affichage du message d'erreur
        If Not validation.ShowError Then
            'Le message d'erreur n'est pas affiché
            Return True
        End If

        Return False
    End Function
#End Region

    ''' <summary>
    ''' Codes are consecutive from the first value: PreInit is 12360558, Test is 12360562 and
    ''' IsCorrectList is 12360565. Inserting or reordering members shifts every later code.
    ''' IsCorrectArea has no code of its own; its errors arrive under HasCriteriaValidation,
    ''' IsCorrectList or Test.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6308_PreInit_Error = 12360558
        AU4x6308_Init_Error
        AU4x6308_InitComplete_Error
        AU4x6308_PreTest_Error
        AU4x6308_Test_Error
        AU4x6308_TestComplete_Error

        AU4x6308_HasCriteriaValidation_Error
        AU4x6308_IsCorrectList_Error
    End Enum
End Class
