Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports XL = Microsoft.Office.Interop.Excel
Imports MyComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component

Friend Class AU4x8611
    Inherits AssignedUnitModel

    '***************************************************************************************************************************
    '* DECLARATIONS
    '***************************************************************************************************************************
#Region "Enumerations liées aux AU"

    ' ************************************************************************************************
    ' ENUMERATION : enuExceptionNumber
    '   - Toutes les enumérations de l'AU sont spécialisés par classe
    ' et séquentielles suivant le type de la classe
    ' ************************************************************************************************
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase, in sequence. Each is set on the wrapping exception in the
        ''' matching method, so the values must stay distinct.
        ''' </summary>
        AU4x8611_PreInit_Error = 64510529
        AU4x8611_Init_Error = 64510530
        AU4x8611_InitComplete_Error = 64510531
        AU4x8611_PreTest_Error = 64510532
        AU4x8611_Test_Error = 64510533
        AU4x8611_TestComplete_Error = 64510534
    End Enum

#End Region

#Region "Variables globales"

    Private objUserParameters As Tools.UserParameters
    Private objWorkbookManager As WorkbookManager = New WorkbookManager()

#End Region

#Region "Propretés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        ' #######################################################
        ' PROPRETE GUID
        ' - Permet de retourner le Guid de la classe
        ' #######################################################
        Get
            Return Nothing
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
        ' %   PROPRIETE PATHS
        ' %   - Paths spécifique au projet
        ' %%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
        Get
            ' DirectCast throws if pioPaths holds anything other than a Component.Paths.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

    '***************************************************************************************************************************
    '* METHODES
    '***************************************************************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION PREINIT
        ' - Utilisé pour la phase de préinit du plugin
        ' #######################################################
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' The application check runs first. A non-Ready state returns before any common
            ' task runs or any setting is saved.
            Dim objResult As AssignedUnit.ReadyState = MyComponent.PreInit.IsValidApplication(Resources)
            If objResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objResult
            End If
            Dim objApplication As String

            ' Récupération ApplicationProcessName depuis le fichier ressources
            objApplication = Resources.ApplicationProcessName
            MyComponent.PreInit.CommonTasks(objApplication, Nothing)

            ' ###############################################################################################
            ' SPECIFIC PROJECT PREINIT TASKS
            ' - Ajouter ici les taches spécifiques du projet en phase de preinit
            ' ###############################################################################################
            objUserParameters = MyComponent.PreInit.SaveUserParameters()


            ' ###############################################################################################

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a lower layer is rethrown as is, keeping its
            ' own error number. Any other exception is wrapped with this phase's number. Every
            ' phase ends with the same pattern.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        ' #######################################################

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION INIT
        ' - Utilisé pour la phase d'initialisation du plugin
        ' - Recopie du fichier exercice dans le répertoire de travail
        ' #######################################################

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim file As FileInfos
        Try
            ' ###############################################################################################
            ' COPIE DU FICHIER EXERCICE
            Dim fic As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' Ajout du fichier à copier
            file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fic.FileInfosList.Add(file)
            ' The copy must finish before the workbook is opened from the working folder. The
            ' File_DestinationName_1 key names the working file in both Init and PreTest, so
            ' both must resolve to the same file.
            FileSystem.FileCopy(fic)
            ' ###############################################################################################

            ' ###############################################################################################
            ' OUVERTURE DU FICHIER EXERCICE
            ' - Ouverture du fichier ( exercice )
            ' - Pour tout autre type d'application, voir la classe CreationFichier dans le module des trucs et
            '   astuces ( TelbeFen.Mediaplus.Components.Office.V2010.Tools.
            ' ###############################################################################################
            Dim objWorkbook As XL.Workbook = DirectCast(MyComponent.ApplicationManager.Application, XL._Application).Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            DirectCast(objWorkbook, XL._Workbook).Activate()

            ' ###############################################################################################
            If objWorkbook IsNot Nothing Then
                DirectCast(MyComponent.ApplicationManager.Application, XL._Application).ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            ' ###############################################################################################
            ' SPECIFIC PROJECT INIT TASKS
            ' - Ajouter ici les taches spécifiques du projet en phase de init
            ' ###############################################################################################

            MyComponent.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            file = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The base Init runs only after the copy, the open and the final tasks have succeeded.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION INITCOMPLETE
        ' - Utilisé pour la phase de finalisation de l'initialisation du plugin
        ' #######################################################
        Dim objWorkbook As XL.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' ###############################################################################################
            ' SPECIFIC PROJECT INITCOMPLETE TASKS
            ' - Ajouter ici les taches spécifiques du projet en phase de Init FINALE
            ' ###############################################################################################
            objWorkbook = DirectCast(MyComponent.ApplicationManager.Application, XL._Application).ActiveWorkbook
            ' Envoi des commentaires dans la collection du gestionnaire du classeur excel
            objWorkbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            ' Pairs of sheet index and cell address, here cell K79 on sheet 1. PreTest checks
            ' the same list with IsCommentOK.
            MyComponent.InitComplete.CreateComment(Resources, objWorkbook, objWorkbookManager.CommentCells)

            With objWorkbookManager.ActiveCells
                ' Pairs of sheet index and cell address: A1 on sheet 2, then A29 on sheet 1.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            End With
            MyComponent.InitComplete.ActiveCell(Resources, objWorkbook, objWorkbookManager.ActiveCells)
            ' Puts row 29 at the top of the visible window.
            DirectCast(MyComponent.ApplicationManager.Application, XL._Application).ActiveWindow.ScrollRow = 29

            ' Ajout du nombre de feuilles du classeur 
            objWorkbookManager.SheetsCount = objWorkbook.Sheets.Count

            ' Ajout du nom des feuilles dans une collection du gestionnaire de classeur 
            Dim xlWorksheet As XL.Worksheet
            For index As Integer = 1 To objWorkbook.Sheets.Count
                ' Every sheet must be a worksheet, since a chart sheet fails this cast. Names
                ' are kept in workbook order. Test uses item 0 as the name of the data sheet
                ' when building the expected source range.
                objWorkbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(index), XL.Worksheet).Name)
            Next

            xlWorksheet = CType(objWorkbook.Sheets(1), XL.Worksheet)
            ' Ajout des cellules et données à vérifier le long du test
            With objWorkbookManager.CellsReferenceText
                ' Row 32 of the first sheet holds the headers of the A32:D77 data block. Their
                ' texts become the expected field names in Test, in this order: item 0 is B32
                ' (row field), item 1 is C32 (column field), item 2 is D32 (data field). An
                ' empty cell has no Value, so ToString throws and InitComplete fails.
                .Add(New KeyValuePair(Of String, String)("B32", xlWorksheet.Range("B32").Value.ToString()))
                .Add(New KeyValuePair(Of String, String)("C32", xlWorksheet.Range("C32").Value.ToString()))
                .Add(New KeyValuePair(Of String, String)("D32", xlWorksheet.Range("D32").Value.ToString()))
            End With
            ' ###############################################################################################
            DirectCast(MyComponent.ApplicationManager.Application, XL._Application).ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION PRETEST
        ' - Utilisé pour la phase de pré-test du plugin
        ' #######################################################
        Dim objReadyState As AssignedUnit.ReadyState
        Dim xlWorkbook As XL.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Vérification des statut ( Browse / Edition )
            objReadyState = MyComponent.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            MyComponent.ApplicationManager.Activate()

            ' Mode édition
            ' Note : voir vue / barre d'état
            objReadyState = MyComponent.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' ###############################################################################################
            ' SPECIFIC PROJECT PRETEST TASKS
            ' - Ajouter ici les éléments du fichier exercice à contrôler avant le test notemment : 
            '   * le nom du fichier
            '   * l'existence de formules sur certaines cellules
            '   * etc....
            ' ############################################################################################### 

            ' On vérifie que le fichier de travail existe
            objReadyState = MyComponent.PreTest.GetWorkBook(Resources, xlWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' xlWorkbook is filled by GetWorkBook just above. Every check below uses it, so
            ' they must stay after this return.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' Vérification fichier caché
            objReadyState = MyComponent.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' Vérification classeur actif
            objReadyState = MyComponent.PreTest.IsWorkBookActive(Resources, xlWorkbook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' 1ère vérification : Nombre de feuilles du classeur
            objReadyState = MyComponent.PreTest.IsSheetNumberOK(Resources, xlWorkbook, objWorkbookManager.SheetsCount)
            ' The sheet count is checked before the sheet names. Both rely on the lists built
            ' in InitComplete.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' 2ème vérification : Nom des feuilles 
            objReadyState = MyComponent.PreTest.IsSheetsNameOK(Resources, xlWorkbook, objWorkbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' 3ème vérification : Commentaires
            objReadyState = MyComponent.PreTest.IsCommentOK(Resources, xlWorkbook, objWorkbookManager.CommentCells)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' 4ème vérification : Cellules modifiées
            objReadyState = MyComponent.PreTest.HasModifiedCells(Resources, DirectCast(xlWorkbook.Sheets(1), XL.Worksheet), objWorkbookManager.CellsReferenceText, MyComponent.PreTest.ValueType.TEXT)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            ' ###############################################################################################
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        Finally
            xlWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION TEST
        ' - Utilisé pour la phase de test du plugin
        ' #######################################################
        ' ###############################################################################################
        ' SPECIFIC PROJECT TEST TASKS
        ' - Ajouter ici les traitements à exécuter sur le fichier exercice
        '   en fonction de son type
        ' - A l'issue du traitement, alimenter le score, mais aussi, si le score est différent de 100,
        '   ajouter, dans result.Message, un message contenant la correction à donner à l'étudiant
        ' - result.Score prend les valeurs de 0 à 100
        ' ###############################################################################################

        Dim workbook As XL.Workbook = Nothing
        Dim oPivotTables As XL.PivotTables = Nothing
        Dim xlPivotTable As XL.PivotTable = Nothing
        ' The caller's result object is replaced, never updated.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Grades whatever workbook is active. This relies on PreTest having found the working
        ' file active.
        workbook = DirectCast(MyComponent.ApplicationManager.Application, XL._Application).ActiveWorkbook
        ' Pivot tables are looked for on the second sheet only, while the data block sits on
        ' the first sheet. This line and the two above run before the Try, so an exception
        ' here reaches the caller without the Test error number.
        oPivotTables = DirectCast(DirectCast(workbook.Sheets(2), XL.Worksheet).PivotTables(), XL.PivotTables)
        Dim commonResources As New Tools.Common()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' Each failed check sets score 0 and returns at once. The order of the checks decides
        ' which message the learner sees, and the score is only ever 0 or 100.
        Try
            ' Exactly one pivot table is required. None gives the SRF message and more than
            ' one gives the B message, both with score 0.
            If oPivotTables.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oPivotTables.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' COM collections are 1-based. The count checks above guarantee exactly one item.
            xlPivotTable = oPivotTables.Item(1)
            Dim strErrorMessageKey As String = String.Empty

            ' Détection du type de la source de données du tableau croisé dynamique
            Dim blSourceDataError As Boolean
            ' This is only a probe. If reading SourceData throws, the pivot table is treated
            ' as built on the workbook data model, and every later field check takes the
            ' split-name branch. If it succeeds, the names are compared as they stand.
            Try
                Dim strTest As String = xlPivotTable.SourceData.ToString()
                blSourceDataError = False
            Catch ex As System.Exception
                blSourceDataError = True
            End Try

            ' Vérification que le tableau croisé dynamique est basé sur la base de données du classeur
            Dim blTableFound As Boolean = False

            ' Dans le cas de la version MS OFFICE 2007, récupération de la source de données
            If blSourceDataError Then
                ' Vérifier si le nom de la feuille de la base de données dans le classeur correspond à 
                ' le nom de la source de données du tableau croisé dynamique
                Dim myCommandText As String = objWorkbookManager.SheetsNames.Item(0) & "!$A$32:$D$77"
                ' Every model table is checked and the loop does not stop at the first match.
                ' One match among them is enough.
                For Each modelTable As XL.ModelTable In workbook.Model.ModelTables
                    If modelTable.SourceWorkbookConnection.WorksheetDataConnection.CommandText.ToString() = myCommandText Then
                        blTableFound = True
                    End If
                Next
            Else
                ' Dans le cas de la version MS OFFICE 2010, récupération de la source de données
                Dim CommandText As String = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.ResourceManager.GetPivotTableSourceRange(MyComponent.ApplicationManager.GetUILanguage())

                ' The A1 form of the range comes from the resource manager for the current UI
                ' language, with the sheet name in quotes. The R1C1 form is also accepted.
                ' R32C1:R77C4 is the same block as A32:D77 (rows 32 to 77, columns 1 to 4), so
                ' for a sheet named Base it reads "'Base'!R32C1:R77C4".
                Dim myPivotTableSourceRange As String = String.Format("'{0}'!{1}", objWorkbookManager.SheetsNames.Item(0), CommandText)
                Dim myPivotTableSourceRangeR1C1 As String = String.Format("'{0}'!R32C1:R77C4", objWorkbookManager.SheetsNames.Item(0))
                If (xlPivotTable.SourceData.ToString() = myPivotTableSourceRange OrElse xlPivotTable.SourceData.ToString() = myPivotTableSourceRangeR1C1) Then
                    blTableFound = True
                End If
            End If

            If Not blTableFound Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Présence d'un seul champs de ligne
            If DirectCast(xlPivotTable.RowFields, XL.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Seul le champ de ligne "Désignation" est d'affiché
            ' 2010 Data1Source1""."Nom de produit"]
            ' 2007 Nom de produit
            Dim strFieldName As String = String.Empty

            If blSourceDataError Then
                ' Data-model field names are split on "." and the third part is kept, with
                ' brackets removed: "[T].[Col].[Col]" gives "Col". A name with fewer than two
                ' dots throws and is reported as a Test error. A dot inside the field name
                ' would shift the parts.
                strFieldName = DirectCast(xlPivotTable.RowFields(1), XL.PivotField).Name.Split(Convert.ToChar("."))(2).Replace("[", String.Empty).Replace("]", String.Empty)
            Else
                strFieldName = DirectCast(xlPivotTable.RowFields(1), XL.PivotField).Name
            End If

            ' The expected row field is the text captured from B32 in InitComplete.
            If strFieldName <> objWorkbookManager.CellsReferenceText.Item(0).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Présence d'un seul champs de colonne
            If DirectCast(xlPivotTable.ColumnFields, XL.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier que le champ de colonne est bien "An" 
            ' An gen.xlf réf. ERR 3425
            ' 2010 "[Data1Source1""."[An]
            ' 2007 [An]
            If blSourceDataError Then
                strFieldName = DirectCast(xlPivotTable.ColumnFields(1), XL.PivotField).Name.Split(Convert.ToChar("."))(2).Replace("[", String.Empty).Replace("]", String.Empty)
            Else
                strFieldName = DirectCast(xlPivotTable.ColumnFields(1), XL.PivotField).Name
            End If

            ' The expected column field is the text captured from C32 in InitComplete.
            If strFieldName <> objWorkbookManager.CellsReferenceText.Item(1).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Le tableau croisé ne comporte qu'un seul champ de données
            If DirectCast(xlPivotTable.DataFields, XL.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Présence du champ "Prix achat € HT"
            ' 2010 Data1Source1""."Prix achat € HT"
            ' 2007 Prix achat € HT
            If blSourceDataError Then
                ' Here the data field matches when the second dot-separated part of its
                ' SourceName contains the D32 header text, after the brackets are removed. A
                ' substring match is enough. On a match strFieldName is set to that header, so
                ' the comparison below passes. Without a match, strFieldName keeps the column
                ' field name from the previous check, and the comparison fails unless C32 and
                ' D32 hold the same text. A SourceName with no dot throws and ends as a Test
                ' error, not a score.
                Dim groups As Boolean = DirectCast(xlPivotTable.DataFields(1), XL.PivotField).SourceName.Split(Convert.ToChar("."))(1).Replace("[", String.Empty).Replace("]", String.Empty).Contains(objWorkbookManager.CellsReferenceText.Item(2).Value)
                If groups = True Then
                    strFieldName = objWorkbookManager.CellsReferenceText.Item(2).Value
                End If
            Else
                strFieldName = DirectCast(xlPivotTable.DataFields(1), XL.PivotField).SourceName
            End If

            If strFieldName <> objWorkbookManager.CellsReferenceText.Item(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie : Calcul effectué par le tableau croisé est bien la "Somme"
            If CInt(DirectCast(xlPivotTable.DataFields(1), XL.PivotField).[Function]) <> XL.XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Bravo 
            result.Score = 100
            result.Message = Resources.HtmlWellDone
            ' ###############################################################################################
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
            workbook = Nothing
            oPivotTables = Nothing
            xlPivotTable = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Reached only after every check passed and the score was set to 100.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' #######################################################
        ' FONCTION TESTCOMPLETE
        ' - Utilisé pour la phase de post test du plugin
        ' #######################################################
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' When the common tasks report NoTrap, the files in the template folder are still
            ' closed before that state is returned. Any other non-Ready state returns at once.
            Dim objReadyState As AssignedUnit.ReadyState = MyComponent.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' ##########################################################################################################
                    ' FERMETURE DE TOUS LES FICHIERS DU REPERTOIRE TEMPLATE
                    Dim objTestComplete As AssignedUnit.ReadyState = MyComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objTestComplete
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Vérification mode édition
            objReadyState = MyComponent.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' ###############################################################################################
            ' SPECIFIC PROJECT TESTCOMPLETE TASKS
            ' - Ajouter ici les éléments à exécuter après avoir passé le test 
            '   (Fermeture de fichiers ou d'application, etc.....
            ' ###############################################################################################
            ' Fermeture du fichier exercice
            MyComponent.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture de tous les classeurs 
            objReadyState = MyComponent.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Restitution des paramètres utilisateurs sauvegarder avant le test
            MyComponent.TestComplete.RestoreUserParameters(objUserParameters)
            ' ###############################################################################################

            ' ##########################################################################################################
            ' FERMETURE DE TOUS LES FICHIERS DU REPERTOIRE TEMPLATE
            objReadyState = MyComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' La trace de l'exception finale est elle faite au niveau du processus principal
            ' - On n'utilise la pile des exceptions que pour tracer les erreurs avec leurs
            '   livels d'erreur
            ' - https://msdn.microsoft.com/fr-fr/library/4170thza(v=vs.71).aspx
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8611_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        objWorkbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
End Class
