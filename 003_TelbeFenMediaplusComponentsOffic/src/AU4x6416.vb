Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.ApplicationManager
Imports TelbeFen.Mediaplus.Client.Plugin.Base.XMLConfiguration
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop

''' <summary>
''' Runs one Excel exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. workbookManager carries the comment cells, active cells and sheet reference
''' data from InitComplete into PreTest.
''' </summary>
Friend Class AU4x6416

    Inherits AssignedUnitModel


#Region "Private Fields"

    ''' <summary> 
    ''' Gestion des Paramètres de l'utilisateur 
    ''' </summary> 
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Propriétés caractéristiques de l'AU
    ''' </summary>
    ''' <remarks></remarks>
    Private workbookManager As New WorkbookManager()


    ''' <summary>
    ''' One error number per phase plus one for countTextBox, consecutive, so a logged number
    ''' points to the method that failed. New numbers should stay unique.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6416_PreInit_Error = 12360644 'Hex : BC0444
        AU4x6416_Init_Error = 12360645 'Hex : BC0445
        AU4x6416_InitComplete_Error = 12360646 'Hex : BC0446
        AU4x6416_PreTest_Error = 12360647 'Hex : BC0447
        AU4x6416_Test_Error = 12360648 'Hex : BC0448
        AU4x6416_TestComplete_Error = 12360649 'Hex : BC0449
        AU4x6416_countTextBox_Error = 12360650 'Hex : BC044A
    End Enum


#End Region 'Private Fields

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Casts the shared base field pioPaths to the Excel Paths type. The cast throws if
    ''' pioPaths holds another type, and the setter writes to that same shared field.
    ''' </summary>
    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Methods"
#Region "Public methods"

    ''' <summary>
    ''' Executé en premier.
    ''' Cette phase a pour but de préparer le poste client à accueillir l'application Excel.
    ''' Il faut vérifier le contexte dans lequel est intervenu le bouton start sur le moteur d'AU :
    ''' campus ou export. En fonction de cela, on fera certaines actions.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok result is returned as is, and MyBase.PreInit is called only when every
            ' step succeeds.
            result = My.Component.PreInit.IsValidApplication(Resources)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return (result)
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Je sauvegarde des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_PreInit_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wd
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return (MyBase.PreInit())
    End Function


    ''' <summary>
    ''' Executé avant le démarrage du navigateur.
    ''' Cette phase a pour but d'initialiser le classeur Dans cette phase, on peut interagir avec l'utilisateur et avec les autres applications.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfos As FileInfos
        Dim pathList As FolderInfos
        Dim objWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            ' Crée la liste qui va contenir les informations relatives aux différents fichiers.
            pathList = New FolderInfos()
            ' Affecte le fichier maître qui va servir à créer le fichier de travail
            pathList.SourceFolder = Paths.SourceFilePath
            ' Affecte le fichier de travail
            pathList.DestinationFolder = Paths(Resources) ' résultat : ""C:\Documents and Settings\General\Application Data\JALRALOR\[..]\HOME\Exercices\Utilisateur"
            ' Crée un fichier et le place dans la liste
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pathList.FileInfosList.Add(fileInfos)
            ' Copie le fichier du bon dossier vers le dossier de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pathList)

            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            objWorkBook.Activate()

            ' Maximiser le fichier Excel au démarrage
            ' Si le fichier de travail est correctement ouvert
            If (Not objWorkBook Is Nothing) Then
                ' La fenêtre va être maximisée
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Sauvegarde du classeur de travail modifié suivant les cas + fermeture de tous les documents
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_Init_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wd
        Finally
            ' Drops the local references to the workbook and the path objects whether or not
            ' an exception was thrown.
            objWorkBook = Nothing
            fileInfos = Nothing
            pathList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return (MyBase.Init())
    End Function


    ''' <summary>
    ''' Executé après le démarrage du navigateur.
    ''' Cette phase a pour but de préparer les informations pour la récupération ultérieure du score et l'affectation 
    ''' des notes et commentaires lors de la fase de pré-test/test
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim objWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim i As Integer

            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' CommentCells and ActiveCells are only appended to and never cleared, so each
            ' call to InitComplete adds another entry. PreTest.IsCommentOK later reads this
            ' same CommentCells list.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, objWorkBook, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "L4:L7"))
            My.Component.InitComplete.ActiveCell(Resources, objWorkBook, workbookManager.ActiveCells)

            ' Sauvegarde du nbr de feuilles
            workbookManager.SheetsCount = objWorkBook.Sheets.Count

            ' Sauvegarde des noms de feuilles dans un tableau
            For i = 1 To objWorkBook.Sheets.Count
                ' The Sheets collection also holds chart sheets, and casting one of them to
                ' Worksheet throws. That failure surfaces as AU4x6416_InitComplete_Error.
                workbookManager.SheetsNames.Add((CType(objWorkBook.Sheets(i), Worksheet)).Name)
            Next

            ' Sauvegarde du classeur de travail en cours (recommandé pour le respect de l'environnement)
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_InitComplete_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wd
        Finally
            objWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return (MyBase.InitComplete())
    End Function


    ''' <summary>
    ''' Vérifications avant le test
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim result As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Checks run in a fixed order and the first non-Ok result is returned at once, so
            ' later checks are skipped.
            result = My.Component.PreTest.CommonTasks(Resources)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            ' Je vais activer l'application pour vérifier si elle est toujours ouverte.
            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.IsInEditMode(Resources)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            ' objWorkbook is only obtained here, and every later check receives it, so
            ' GetWorkBook must stay ahead of them.
            result = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            result = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            'Vérifier le nb de sheet
            result = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            result = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

            ' Vérifie que le commentaire a été bien écrit
            result = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return (result)
            End If

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_PreTest_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wd
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return (MyBase.PreTest())
    End Function


    ''' <summary>
    ''' Réalisation des Vérifications
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWorkbook As Workbook = Nothing, objWorksheet As Worksheet = Nothing
        Dim objChartObjects As ChartObjects = Nothing, objChart As Chart = Nothing
        Dim CountshapeTextBox As Integer = 0, hasTextBoxInChart As Boolean = False, shapeTextBox As Shape = Nothing
        ' The caller's result is replaced before any check runs, so it already holds a fresh
        ' Result if an exception is thrown below.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ce TP doit s'effectuer sur la Feuil1 (cAPitale!)
            objWorksheet = CType(objWorkbook.Sheets(1), Worksheet)

            objChartObjects = CType(objWorksheet.ChartObjects(), ChartObjects) 'Microsoft.Office.Interop.Excel.ChartObjects
            'récupérer le graphique
            If objChartObjects.Count <> 0 Then
                ' Only the first chart object is inspected. Text boxes inside any other chart
                ' on the sheet are never looked at.
                objChart = CType(objChartObjects.Item(1), ChartObject).Chart
            End If

            'compter le nombre de zone de texte
            CountshapeTextBox = countTextBox(objWorksheet, objChart, hasTextBoxInChart, shapeTextBox)

            'Vérification de la réponse 4
            If hasTextBoxInChart Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la réponse 1
            If CountshapeTextBox = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la réponse 3
            If CountshapeTextBox > 1 Then 'on regarde s'il y a plus d'une zone de texte insérée sur le graphe (il ne faut en garder qu'une)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la réponse 2
            If shapeTextBox.TextFrame2.TextRange.Text.Trim() = String.Empty Then 'on regarde s'il y a texte sur la zone de texte insérée sur le graphe (il ne faut en garder qu'une)
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification de la réponse 9
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_Test_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wd
        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            objChartObjects = Nothing
            objChart = Nothing
            shapeTextBox = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Every scoring outcome, including the 0 scores returned above, reports Ok. A wrong
        ' answer is a result, not an error; only exceptions signal failure.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function


    ''' <summary>
    ''' Actions après le parcours de l'exercice
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim result As AssignedUnit.ReadyState

            result = My.Component.TestComplete.CommonTasks(Resources)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only an ErrorUser result triggers closing the files in the working and
                ' template folders. If that close fails, its result is returned in place of
                ' the original one. Any other non-Ok result is returned without closing
                ' anything.
                If (result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim result2 As AssignedUnit.ReadyState

                    result2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (result2.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                        Return (result2)
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return (result)
            End If

            'ET
            result = My.Component.PreTest.IsInEditMode(Resources)
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return (result)
            End If

            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            result = My.Component.TestComplete.CloseOtherFiles(Resources)

            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return (result)
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This final sweep runs after the user parameters are restored, so a failure here
            ' is returned without undoing that restore.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Message s'il y a des fichiers qui n'ont pas pu être fermés 
            If (result.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return (result)
            End If

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_TestComplete_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wd
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return (MyBase.TestComplete())
    End Function
#End Region 'Public methods

#Region "Private methods"

    ''' <summary>
    ''' cette méthode permet de vérifier le nombre de zone de texte qu'il y a dans le graphe
    ''' </summary>
    ''' <param name="sheet">sheet qui contient le graphique</param>
    ''' <param name="chart">Le graphique dans la feuille logicielle</param>
    ''' <param name="hasTextBoxInChart">booléen pour savoir s'il y a un champ texte dans le graphique</param>
    ''' <param name="shapeTextBox">zone de texte qu'il y a dans le graphique</param>
    ''' <returns>Le nombre de champs texte dans le graphique</returns>
    ''' <remarks></remarks>
    Private Function countTextBox(ByVal sheet As Worksheet, ByVal chart As Chart, ByRef hasTextBoxInChart As Boolean, ByRef shapeTextBox As Shape) As Integer

        Dim shapeX As Shape = Nothing, CountshapeTextBox As Integer = 0
        TraceHelp.DebutTrace(Me.GetType().ToString(), "countTextBox")

        Try
            Dim i As Integer

            'on parcoure les shapes de la feuille
            For i = 1 To sheet.Shapes.Count
                shapeX = sheet.Shapes.Item(i)
                If shapeX.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    ' on garde la dernière zone de texte (on est assuré qu'il y en au plus une
                    shapeTextBox = shapeX
                    'On compte le nombre de zone de texte insérée dans la page
                    CountshapeTextBox += 1
                End If
            Next

            ' si on a récupéré un chart dans la feuille
            If Not chart Is Nothing Then
                'on parcoure les shapes du chart
                For i = 1 To chart.Shapes.Count
                    shapeX = chart.Shapes.Item(i)
                    If shapeX.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        hasTextBoxInChart = True
                    End If
                Next
            End If

        Catch ex As WindowsApplicationException  '// on a déjà loggué l'erreur dans le niveau inférieur.
            TraceHelp.FinTrace(Me.GetType().ToString(), "countTextBox")
            Throw
        Catch ex As Exception
            Dim wd As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountTextBox du point : " & Me.GetType().ToString(), ex)
            wd.ErrorNumber = enuExceptionNumber.AU4x6416_countTextBox_Error
            Trace.TraceError("Error : " & wd.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "countTextBox")
            Throw wd
        Finally
            shapeX = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "countTextBox", CountshapeTextBox.ToString())

        Return CountshapeTextBox

    End Function
#End Region 'Private methods

#End Region 'Methods

End Class
