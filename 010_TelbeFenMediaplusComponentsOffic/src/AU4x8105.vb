#Region "Imports"

Imports System.Reflection
Imports System.Runtime.InteropServices

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports Microsoft.Office.Interop

Imports Xl = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions


#End Region

Friend Class AU4x8105

    Inherits AssignedUnitModel

#Region "Private Enum"

    ''' <summary>
    ''' Each phase has its own error number, so a logged error identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8105_PreInit_Error = 64509652
        AU4x8105_Init_Error = 64509653
        AU4x8105_InitComplete_Error = 64509654
        AU4x8105_PreTest_Error = 64509655
        AU4x8105_Test_Error = 64509656
        AU4x8105_TestComplete_Error = 64509657
        AU4x8105_CheckA2Format_Error = 64509658
    End Enum

#End Region

#Region "Declaration des variables locales"

    ''' <summary>
    ''' Déclare mes User Parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Déclare la classe qui fournit des méthodes de vérification
    ''' </summary>
    ''' <remarks></remarks>
    Private workbookManager As New Tools.WorkbookManager
#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Fournit GUID associé à un ActivityUnit. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Le GUID doit être le même que celui du fichier composant.xml associé</remarks>
    Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Fournit les chemins de travail de l'exercice
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' The property keeps its value in the inherited pioPaths field, cast to
            ' Component.Paths.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Teste les conditions préliminaires de mise en route de l'ActivityUnit
    ''' </summary>
    ''' <returns>InitState</returns>
    ''' <remarks></remarks>
    Overrides Function PreInit() As Base.AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Test que l'application Intallée est bien la bonne & compare la version mini de l'os
            Dim retourEtat As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retourEtat
            End If


            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' The settings saved here are restored in TestComplete. If PreInit returns early,
            ' userParameters stays Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so its own error number
            ' survives. Any other exception is wrapped with this class's number. Each exit path
            ' calls FinTrace to close the DebutTrace entry.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Récupère l'exception générée par PreInit du module Commun
            Throw
        Catch ex As Exception
            ' Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_PreInit_Error
            ' Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Lance l'exception properement formatée a Me ci-dessus
            Throw reEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base result is returned only after every check above has passed.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Construction du fichier de travail à partir du fichier d'origine et ouverture de celui-ci
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function Init() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filInfos As Base.Component.FileInfos

        Try

            'Copie des fichiers du dossier SOURCE vers le dossier TEMPORAIRE
            Dim fodInfos = New Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Paths(Me.Resources)}
            ' The destination name from resources is also used to open the file below and to find
            ' it again in PreTest, so the resource keys must stay consistent.
            filInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fodInfos.FileInfosList.Add(filInfos)
            Base.Component.FileSystem.FileCopy(fodInfos)
            Dim Wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            Wb.Activate()

            'Maximise l'application
            If Wb Is Nothing = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Récupère l'exception générée par Init et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            ' Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_Init_Error
            ' Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Lance l'exception properement formatée à Me ci-dessus
            Throw reEx
        Finally
            filInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Si un fichier est ouvert, met en place les éléments dynamiques nécessaires au test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        '----------------------------------------------------------------

        'Facultatif, InitComplete n'est utilisé que si nécessaire

        '----------------------------------------------------------------

        Dim vWorkBook As Xl.Workbook = Nothing
        Dim monRange As Xl.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            vWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim cellCommentCollection As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each pair holds an Integer key and a cell address. The same pairs, read back through
            ' workbookManager.CommentCells, are what PreTest checks with IsCommentOK, so any
            ' change here must keep both sides matching.
            cellCommentCollection.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            cellCommentCollection.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, vWorkBook, workbookManager.CommentCells)

            Dim cellActiveCollection As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            cellActiveCollection.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            cellActiveCollection.Add(New KeyValuePair(Of Integer, String)(1, "B11"))
            My.Component.InitComplete.ActiveCell(Resources, vWorkBook, workbookManager.ActiveCells)

            'Récupère le nombre de feuilles dans workbook_1   
            workbookManager.SheetsCount = vWorkBook.Sheets.Count

            ' Récupère le nom de toutes les feuilles
            For i As Integer = 1 To vWorkBook.Sheets.Count
                'Ajoute le nom de feuilles manquantes dans le Workbook_1 dans un tableau de string
                workbookManager.SheetsNames.Add(CType(vWorkBook.Sheets(i), Xl.Worksheet).Name)
            Next

            'Défini la varible monRange comme étant la plage de cellules A2:E2 de la feuille 1 du classeur
            monRange = CType(vWorkBook.Sheets(1), Xl.Worksheet).Range("A2:E2")
            'Défini JALRALOR comme étant A2:E2 du classeur ouvert
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", monRange, False)
            ' Saving writes the comments and the hidden name into the working file on disk as
            ' well.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Récupère l'exception générée par InitComplete et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            'Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            'Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_InitComplete_Error
            'Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'Lance l'exception properement formatée à MyBase ci-dessus
            Throw reEx
        Finally
            ' Clearing the variables drops only the managed references. The COM objects are freed
            ' when the runtime releases its wrappers.
            vWorkBook = Nothing
            monRange = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Teste si les variables Ws et Wb ne sont pas rempli alors teste les variables
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim vWorkBook As Xl.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim retourEtat As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            My.Component.ApplicationManager.Activate()

            ' Edit mode is checked before any workbook access, since Excel does not accept
            ' automation calls while a cell is being edited.
            retourEtat = My.Component.PreTest.IsInEditMode(Me.Resources)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            'Si ces variables ne sont pas remplies alors Wb égal cette variable
            retourEtat = My.Component.PreTest.GetWorkBook(Me.Resources, vWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            retourEtat = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            retourEtat = My.Component.PreTest.IsWorkBookActive(Me.Resources, vWorkBook)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            retourEtat = My.Component.PreTest.IsSheetNumberOK(Me.Resources, vWorkBook, Me.workbookManager.SheetsCount)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If


            retourEtat = My.Component.PreTest.IsSheetsNameOK(Me.Resources, vWorkBook, Me.workbookManager.SheetsNames)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            ' Test reads A2 on the first sheet of the active workbook, so the first sheet must be
            ' active before grading.
            retourEtat = My.Component.PreTest.IsSheetActive(Me.Resources, CType(vWorkBook.Sheets(1), Xl.Worksheet))
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

            retourEtat = My.Component.PreTest.IsCommentOK(Me.Resources, vWorkBook, Me.workbookManager.CommentCells)
            If retourEtat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retourEtat
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Récupère l'exception générée par PreTest et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            'Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            'Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_PreTest_Error
            'Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'Lance l'exception properement formatée à MyBase ci-dessus
            Throw reEx

        Finally

            vWorkBook = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Teste différents éléments possiblement demandés pour ce type d'exercice
    ''' </summary>
    ''' <param name="result">Doit être passé avec la variable "result" ayant servi à l'appel de la méthode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim oWb As Xl.Workbook = Nothing
        Dim currentCell As Xl.Range = Nothing

        ' Any object passed in is replaced, so the caller always gets a fresh result.
        result = New Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' ActiveWorkbook is used directly because PreTest has already confirmed that the
            ' working file is the active workbook.
            oWb = My.Component.ApplicationManager.Application.ActiveWorkbook
            currentCell = CType(CType(oWb.Sheets(1), Xl.Worksheet).Range("A2"), Xl.Range)

            ' A failed check is reported through result, with score 0 and a message, while the
            ' method still returns Ok. An error state comes only from exceptions.
            If CheckA2Format(oWb, currentCell) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Text is the displayed value, so a formula that shows an empty string passes as
            ' cleared. This check runs only after the format check, so a failing format always
            ' gets the Html_Response_SRF message, even if content remains.
            If currentCell.Text.ToString <> String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Récupère l'exception générée par Test et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            'Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            'Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_Test_Error
            'Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'Lance l'exception properement formatée à MyBase ci-dessus
            Throw reEx

        Finally

            oWb = Nothing
            currentCell = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Vérifie que les paramétrages d'origine sont bien restaurés
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>La sauvegarde des divers fichiers modifiés ou créés est un plus</remarks>
    Overrides Function TestComplete() As Base.AssignedUnit.ReadyState


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim etatRetour As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If etatRetour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Ko state closes the files in the working folders before returning. Other
                ' states that are not Ok are returned with the files left open.
                If etatRetour.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim etatRetourBis As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If etatRetourBis.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return etatRetourBis
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatRetour
            End If

            etatRetour = My.Component.PreTest.IsInEditMode(Me.Resources)
            If etatRetour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatRetour
            End If

            ' Ferme le document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            etatRetour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If etatRetour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatRetour
            End If

            'Remet les parametres par défaut de office dans le registre
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de tout fichier ouvert par l'application
            etatRetour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If etatRetour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatRetour
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Récupère l'exception générée par TestComplete et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            'Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            'Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_TestComplete_Error
            'Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'Lance l'exception properement formatée à MyBase ci-dessus
            Throw reEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete


    End Function
#End Region

#Region "Méthodes propres"

    Private Function CheckA2Format(ByVal workbook As Xl.Workbook, ByVal cellA2 As Xl.Range) As Boolean

        Dim rgeFormat As Xl.Range = Nothing
        Dim borders As Xl.Borders = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CheckA2Format")

        Dim nameA2 As Xl.Name = Nothing
        Try
            ' Z10000 is the reference for the sheet's unformatted number format and font style, so
            ' A2 passes only when it matches that cell. Formatting Z10000 itself shifts the
            ' reference.
            rgeFormat = CType(workbook.Sheets(1), Xl.Worksheet).Range("Z10000")

            ' A Nothing number format is treated as remaining formatting rather than compared.
            If cellA2.NumberFormat Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                Return False
            End If


            ' Apart from the number format, each property is compared with Excel's values for an
            ' unformatted cell: general horizontal alignment, bottom vertical alignment, no wrap
            ' and horizontal orientation. Or evaluates every operand, so all properties are read
            ' even after one mismatch.
            If cellA2.NumberFormat.ToString <> rgeFormat.NumberFormat.ToString Or CInt(cellA2.HorizontalAlignment) <> Xl.XlHAlign.xlHAlignGeneral Or CInt(cellA2.VerticalAlignment) <> Xl.XlVAlign.xlVAlignBottom Or cellA2.WrapText.Equals(True) Or CInt(cellA2.Orientation) <> Xl.XlOrientation.xlHorizontal Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                Return False
            End If

            ' FontStyle is a display string such as "Bold". Both values come from the same Excel
            ' instance, so the comparison holds whatever language the installation uses.
            If cellA2.Font.FontStyle.ToString <> rgeFormat.Font.FontStyle.ToString Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                Return False
            End If

            borders = cellA2.Borders
            ' Only the four outer edges are read. Diagonal borders do not affect the result.
            If Convert.ToInt32(borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) <> Xl.XlLineStyle.xlLineStyleNone Or Convert.ToInt32(borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) <> Xl.XlLineStyle.xlLineStyleNone Or Convert.ToInt32(borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) <> Xl.XlLineStyle.xlLineStyleNone Or Convert.ToInt32(borders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) <> Xl.XlLineStyle.xlLineStyleNone Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                Return False
            End If

            ' Locked True and FormulaHidden False are Excel's defaults for a new cell, so changed
            ' protection settings count as remaining formatting, just as a fill colour or pattern
            ' does.
            If Convert.ToInt32(cellA2.Interior.ColorIndex) <> Xl.XlColorIndex.xlColorIndexNone Or Convert.ToInt32(cellA2.Interior.Pattern) <> Xl.XlPattern.xlPatternNone Or (Convert.ToInt32(cellA2.Interior.PatternColorIndex) <> Xl.XlColorIndex.xlColorIndexAutomatic And Convert.ToInt32(cellA2.Interior.PatternColorIndex) <> Xl.XlColorIndex.xlColorIndexNone) Or cellA2.Locked.Equals(False) Or cellA2.FormulaHidden.Equals(True) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                Return False
            End If

            ' If no name is called JALRALOR, the loop finds nothing and the name check passes.
            ' Only a JALRALOR that points elsewhere makes the result False. Names is indexed from
            ' 1.
            For ix As Integer = 1 To workbook.Names.Count
                nameA2 = CType(workbook.Names.Item(ix), Xl.Name)

                If nameA2.Name.ToString = "JALRALOR" Then
                    'Defini le nom JALRALOR dans le classeur_1 en le comparant à A2:E2 de Feuil1 classeur_1
                    If nameA2.RefersTo.ToString.ToLower <> String.Concat("=", workbookManager.SheetsNames(0), "!$A$2:$E$2").ToLower Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "False")
                        Return False
                    End If
                End If

            Next

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format")
            'Récupère l'exception générée par CheckA2Format et la renvoie à l'ActivityUnitHost
            Throw
        Catch ex As Exception
            'Construit une nouvelle exception
            Dim reEx As New WindowsApplicationException("Une erreur est survenue pendant la vérification de la cellule A2 " & Me.GetType.ToString, ex)
            'Affecte le numéro d'erreur de l'exception
            reEx.ErrorNumber = enuExceptionNumber.AU4x8105_CheckA2Format_Error
            'Envoie d'une trace de l'erreur
            Trace.TraceError("Error : " & reEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format")
            'Lance l'exception properement formatée à MyBase ci-dessus
            Throw reEx
            'Code qui sera toujours executé
        Finally
            'Libère toutes les variables utilisées par la méthode
            rgeFormat = Nothing
            borders = Nothing
            nameA2 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CheckA2Format", "True")

        Return True
    End Function


#End Region

End Class
