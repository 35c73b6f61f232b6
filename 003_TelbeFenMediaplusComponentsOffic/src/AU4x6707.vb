Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports IF_AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions


''' ******************************************************************************
''' <summary>
''' <para>Title   : AU4x6707 : EN   Formulas Proposed Result</para>
''' <para>File    : TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.AU4x6707.vb</para>
''' <para>Date    : 2014.12.05</para>
''' </summary>
''' ******************************************************************************
Friend Class AU4x6707
    Inherits AssignedUnitModel
#Region " Members "

    ''' <summary>
    ''' One error number per phase, so a traced error identifies both this class and the phase
    ''' that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6707_PreInit_Error = 12360756
        AU4x6707_Init_Error = 12360757
        AU4x6707_InitComplete_Error = 12360758
        AU4x6707_PreTest_Error = 12360759
        AU4x6707_Test_Error = 12360760
        AU4x6707_TestComplete_Error = 12360761
    End Enum

    Private userParameters As UserParameters
    Private workbookManager As WorkbookManager = New WorkbookManager()

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim id As System.Guid
            Return id
        End Get
    End Property

    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' CType throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region "IUV_AssignedUnit Functions"
#Region "PreInit"
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' Initialisation du retour de la fonction
        Dim OR_PreInit As ReadyState
        Dim nomProcessus As String

        Try

            ' Test de présence des applications
            OR_PreInit = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' On a non-Ok state the common preinit tasks and the saving of user parameters are
            ' skipped.
            If OR_PreInit.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return OR_PreInit
            End If

            nomProcessus = Me.Resources.ApplicationProcessName

            ' Appel de la gestion des taches communes de preinit
            My.Component.PreInit.CommonTasks(nomProcessus, Nothing)

            ' Properietes speciales
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' WindowsApplicationException is rethrown as is to keep its own ErrorNumber. Any
            ' other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            ' par le composant.
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_PreInit_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())
            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw OEX_Exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Valeur de retour.
        Return MyBase.PreInit()

    End Function 'class level PreInit function
#End Region
#Region "Init"
    Public Overrides Function Init() As ReadyState

        Dim fia_SourceDestinationFiles As FileInfos = Nothing
        Dim foi_SourceDestinationFolders As FolderInfos = Nothing
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Ajout du fichier à copier
            foi_SourceDestinationFolders = New FolderInfos()
            foi_SourceDestinationFolders.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder from Paths(Resources) is also the folder passed to
            ' FinalTasks and to CloseAllFilesInJalralorFolders.
            foi_SourceDestinationFolders.DestinationFolder = Me.Paths(Me.Resources)

            fia_SourceDestinationFiles = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            foi_SourceDestinationFolders.FileInfosList.Add(fia_SourceDestinationFiles)

            ' Copie des fichiers
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(foi_SourceDestinationFolders)

            ' Ouverture des fichiers sources pour observation ou travail
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            CType(wb, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' Activation du classeur
            If wb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            ' Trace la sortie de la fonction
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            ' par le composant.
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_Init_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())
            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw OEX_Exception
        Finally
            'libère de la mémoire avec la destruction des objets
            wb = Nothing

            fia_SourceDestinationFiles = Nothing
            foi_SourceDestinationFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function 'class level Init function
#End Region
#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Listes des commentaires à créer pour l'observateur
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            ' Création des commentaires
            My.Component.InitComplete.CreateComment(Me.Resources, wb, Me.workbookManager.CommentCells)

            ' Listes des cellules actives
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "B83"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            'Cellules Actives
            My.Component.InitComplete.ActiveCell(Me.Resources, wb, Me.workbookManager.ActiveCells)

            ' Stockage du nombre de sheet qui doit avoir le classeur
            Me.workbookManager.SheetsCount = wb.Sheets.Count

            ' Stockage du nom des sheets que doit avoir le classeur
            For i As Integer = 1 To wb.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(wb.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'récupération de la feuille dans laquelle sont contenues les cellules à tester
            ws = CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)

            ' Récupère la première valeur de la cellule de reférence
            ' Création de la liste de cellules de référence
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("B13", CType(ws.Range("B13").Value, Double)))

            ' Sauvegarde du classeur actif
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            ' par le composant.
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_InitComplete_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())
            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw OEX_Exception
        Finally

            wb = Nothing
            ws = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function 'class level InitComplete function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' Each check stops the phase at the first non-Ok state and returns it unchanged. Checks
    ''' after it are then skipped, including the reference-value check.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim state As ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Contrôle de la cohérence des applications avec le fichier
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Active la première feuille de classeur si elle est cachée
            My.Component.ApplicationManager.Activate()

            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Return state
            End If

            ' Recuperation du classeur en cours Excel
            state = My.Component.PreTest.GetWorkBook(Me.Resources, wb, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Savoir si le classeur est caché ou non 
            state = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Activation du classeur du dossier modèle
            state = My.Component.PreTest.IsWorkBookActive(Me.Resources, wb)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérification du nombre de Sheets
            state = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wb, Me.workbookManager.SheetsCount)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérification du nom des Sheets
            state = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wb, Me.workbookManager.SheetsNames)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Activation de la Sheets
            state = My.Component.PreTest.IsSheetActive(Me.Resources, CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet))
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If


            ' Vérification des commentaires
            state = My.Component.PreTest.IsCommentOK(Me.Resources, wb, Me.workbookManager.CommentCells)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test pour verifier si les cellules sont vides
            state = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), "B4:D6")
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test pour verifier que les cellules ne contiennent pas de rouge
            state = My.Component.PreTest.IsValidCell(Me.Resources, CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), "B4:D6")
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test pour verifier que les cellules sont de type "number"
            state = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B4:D6"}, "Double", False)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Test pour verifier que les cellules de référence contiennent toujours la même valeur
            state = My.Component.PreTest.HasModifiedCells(Of String, Double)(Me.Resources, _
                                                                                CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), _
                                                                                Me.workbookManager.CellsReferenceValue, _
                                                                                My.Component.PreTest.ValueType.NUMERIC)
            If state.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok Then
                ' KO arret de la phase
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            ' par le composant.
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_PreTest_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())
            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw OEX_Exception
        Finally
            ' Rend inactif
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function 'class level PreTest function
#End Region
#Region "Test"
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rgResults As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rgLimits As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rgCurrent As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim commonFunctions As New Tools.Common()
        Dim minValues As New List(Of Double)()

        ' result is replaced on entry, so any Score or Message the caller passed in is lost.
        ' If an exception is thrown, the caller is left holding this fresh, unscored Result.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Récupération du classeur en cours
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Feuille en cours
            ws = CType(wb.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)

            ' Récupération des cellules de la feuille
            rgResults = ws.Range("B16:D18")

            'Vérifie si les cellules de résultats contiennent des formules
            For Each rgCurrent In rgResults
                'Si la condition est True alors une erreur est levée car il manque une formule dans la plage
                If CBool(rgCurrent.HasFormula) = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    ' A failed answer is still a successful phase: the outcome is carried by
                    ' result.Score and result.Message, and ReadyState stays Ok. The Finally
                    ' block still runs on this Return.
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'Vérifie si les cellules de résultats ne contiennent pas d'erreurs
            For Each rgCurrent In rgResults
                If commonFunctions.IsXLCVErr(rgCurrent) = True Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            'vérifie si le résultat est dans un tableau
            If Not (TypeOf rgResults.HasArray Is Boolean AndAlso CBool(rgResults.HasArray)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Récupération de la plage de limites
            rgLimits = ws.Range("B4:D6")
            'Valeur attendue (limite majorée de 5%) dans la liste
            For Each rgCurrent In rgLimits
                ' Expected value for each limit is the limit raised by 5%, e.g. 200 gives 210.
                ' B4:D6 and B16:D18 have the same 3x3 shape and are both walked row by row, so
                ' the nine entries here line up with rgResults.Cells(1) to Cells(9). An empty
                ' limit cell converts to 0, so its expected result is 0.
                minValues.Add(CType(ws.Range(rgCurrent.Address).Value, Double) * 1.05)
            Next

            ' Vérifications des valeurs données dans la case résultat
            For i As Integer = 1 To rgResults.Cells.Count
                ' Récupération de la case en cours
                rgCurrent = CType(rgResults.Cells(i), Microsoft.Office.Interop.Excel.Range)

                ' Si la case en cours n'est pas égale à la valeur attendue, 
                ' l'utilisateur n'a pas respecté les consignes.
                If Not (TypeOf rgCurrent.Value Is Double) OrElse Math.Round(CType(rgCurrent.Value, Double), 2) <> Math.Round(minValues(i - 1), 2) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

            Next

            ' Toutes les vérifications sont passés, l'utilisateur a réussi ce test
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            ' par le composant.
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_Test_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())
            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw OEX_Exception
        Finally
            wb = Nothing
            ws = Nothing
            rgResults = Nothing
            rgLimits = Nothing
            rgCurrent = Nothing
            commonFunctions = Nothing
            minValues = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Unlike the other phases, Test returns Ok itself and does not call MyBase.Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function 'class level Test function
#End Region
#Region "TestComplete"
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim or_State As ReadyState
            or_State = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Only a Ko state closes the files in the working and template folders before
            ' returning. Other non-Ok states return without closing anything.
            If (or_State.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok) Then
                If (or_State.ReadyState = IF_AU.ReadyState.EnuReadyState.None) Then
                    Dim or_CloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (or_CloseState.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return or_CloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return or_State
            End If

            'avant de fermer les fichiers il est nécessaire de vérifier s'il n'y a pas une cellule en cours
            or_State = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (or_State.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return or_State
            End If

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' Fermeture de tous les fichiers 
            or_State = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If (or_State.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return or_State
            End If

            ' Restaure les parametres initiaux de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Final pass over the working and template folders after the user's parameters are
            ' restored.
            or_State = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (or_State.ReadyState <> IF_AU.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return or_State
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            ' Traitement spécifique de gestion des erreurs non traitées
            Dim OEX_Exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            OEX_Exception.ErrorNumber = enuExceptionNumber.AU4x6707_TestComplete_Error
            Trace.TraceError("Error : " & OEX_Exception.ToString())

            ' Ecriture dans la trace de l'appel de la fonction de sortie
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw OEX_Exception
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function 'class level TestComplete function
#End Region

#End Region

#End Region

End Class
