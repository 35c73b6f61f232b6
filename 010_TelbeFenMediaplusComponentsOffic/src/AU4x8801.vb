#Region ".Net namespaces"

Imports System.ComponentModel
Imports System.IO

#End Region

#Region " Jalralor namespaces "

Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.Runtime.InteropServices
#End Region

''' -----------------------------------------------------------------------------
''' <summary>
''' Assigned unit checking a hyperlink inserted in an Excel workbook
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Friend Class AU4x8801

    Inherits AssignedUnitModel

#Region " Constructor and Destructor "

    Public Sub New()

        MyBase.New()

    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing converts to the default Guid, so every call returns the same value.
            Return Nothing
        End Get
    End Property

#End Region

#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Object containing all files and folder information used by the assigned unit
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' Shadows hides the base Paths by name only. Code that reaches Paths through a
            ' base-class reference gets the base member, not this one.
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ' Save user parameters before any change
    Private userParameters As UserParameters

    ' Workbook files which are used during the AU
    Private workbookManager As New WorkbookManager()

    Private appliWord As Microsoft.Office.Interop.Word.Application

#End Region

    ''' <summary>
    ''' Ferme Word et ses documents quand l'exercice l'a ouvert, sans les enregistrer.
    ''' </summary>
    Private Sub CloseWordFile()
        Try
            If appliWord IsNot Nothing Then
                appliWord.Quit(False)
                appliWord = Nothing
            End If
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la fermeture de Word", ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8801_CloseWordFile_Error
            Throw wex
        End Try
    End Sub

#Region " Enums "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Exceptions enumeration
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each value is set as ErrorNumber on the wrapper exception of one phase. The number
        ''' in the logged error therefore identifies which phase failed.
        ''' </summary>
        AU4x8801_PreInit_Error = 64510644
        AU4x8801_Init_Error = 64510647
        AU4x8801_InitComplete_Error = 64510649
        AU4x8801_PreTest_Error = 64510652
        AU4x8801_Test_Error = 64510653
        AU4x8801_TestComplete_Error = 64510654
        AU4x8801_CloseWordFile_Error = 64510655
    End Enum

#End Region

#Region " Methods used for the AU life cycle "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method is used for all task dealing with save user parameters, controls
    ''' of assigned unit features on the systeme, on the graphic card, on the screen, 
    ''' removing files
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' A WindowsApplicationException is rethrown unchanged with Throw, which keeps its
        ' number and stack. Any other exception is wrapped with this phase's error number.
        ' Every phase follows this pattern.
        Try
            ' Check Component and O/S usability
            Dim returnValue As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' Returning here skips SaveUserParameters, which leaves userParameters as Nothing
            ' for TestComplete.
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return returnValue
            End If

            ' Save user parameters before any change
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_PreInit_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw e

        End Try

        ' Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Return base result
        Return MyBase.PreInit()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method is used to initialize the component
    ''' to initialize a practical exercise :
    ''' for the Mediaplus® Animation method this method is used to copy files from 
    ''' the Template folder to the Source Documents folder and to give to files the 
    ''' instructions defined in the IMS manifest file, for the Mediaplus® Task method
    ''' it's used to start any application used for the activity like Word, Excel,...
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        ' Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        ' Variable declarations
        Dim fileData As FileInfos
        Try

            ' Folder information
            Dim folderData As New FolderInfos With _
                {  _
                    .SourceFolder = Paths.SourceFilePath, _
                    .DestinationFolder = Paths(Resources) _
                }

            ' Copy file
            fileData = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' File 1 is the workbook opened below. File 2 is the hyperlink target that Test
            ' compares against.
            folderData.FileInfosList.Add(fileData)

            ' Copy file
            fileData = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            folderData.FileInfosList.Add(fileData)

            ' Copy all files at instructions from Resources folder to Eleve folder
            FileSystem.FileCopy(folderData)

            'open the document
            Dim wb1 As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            wb1.Activate()

            If Not wb1 Is Nothing Then

                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Final tasks
            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_Init_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw e

        Finally
            fileData = Nothing

        End Try

        ' Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Return base result
        Return MyBase.Init()

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method will initialize Excel Toolbars, comments cells and save the user
    ''' file
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        ' Variable declaration
        Dim userWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Fermer les fichiers ouverts par le précédent AU.
            ' Avec Word, il n'y a aucun fichier ouvert.
            CloseWordFile()

            ' Recupere le classeur ouvert
            userWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Tableau contenant les cellules qui doivent êtres commentées au moment de la sauvegarde
            ' de l'exercice de l'élève
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K50"))
            ' Commentaire de toutes les cellules contenues dans le tableau
            My.Component.InitComplete.CreateComment(Resources, userWorkbook, workbookManager.CommentCells)

            ' On creer un tableau qui contient les cellules actives lors de la sauvegarde de 
            ' l'exercice de l'élève
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ' Sélection des cellule actives de toutes les feuilles
            My.Component.InitComplete.ActiveCell(Resources, userWorkbook, workbookManager.ActiveCells)

            ' Recupération du nombre de feuilles sur le classeur
            workbookManager.SheetsCount = userWorkbook.Sheets.Count

            ' Recuperation du nom des feuilles pour pouvoir les nommer de la meme façon lors du 
            ' prochain test
            For sheetIndex As Integer = 1 To userWorkbook.Sheets.Count
                ' Sheets also holds chart sheets. Casting one of them to Worksheet throws
                ' InvalidCastException, which surfaces as AU4x8801_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(userWorkbook.Sheets.Item(sheetIndex), Worksheet).Name)
            Next

            ' Sauvegarde du fichier excel de l'élève
            userWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw e

        Finally
            userWorkbook = Nothing

        End Try

        ' Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Return ReadyState
        Return MyBase.InitComplete()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method will check the user file :
    ''' - is file exist
    ''' - is file hidden
    ''' - is file the active file
    ''' - are the comment cells contained in the file
    ''' - does the number of sheets is equal to the expected one
    ''' - does the sheet name are equal to expected ones
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        ' Variable declaration
        Dim returnValue As ReadyState
        Dim userWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' Debut de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Control before PreTest
            returnValue = My.Component.PreTest.CommonTasks(Resources)

            ' Each check returns on its first non-ready state. The learner is therefore given
            ' one reason at a time, in this order.
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Activating Excel
            My.Component.ApplicationManager.Activate()

            ' Is Excel in edit mode ?
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Does the workbook exist ?
            returnValue = My.Component.PreTest.GetWorkBook(Resources, userWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Is the workbook hidden ?
            returnValue = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Is the workbook active ?
            returnValue = My.Component.PreTest.IsWorkBookActive(Resources, userWorkbook)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Is the number of sheets OK ?
            returnValue = My.Component.PreTest.IsSheetNumberOK(Resources, userWorkbook, workbookManager.SheetsCount)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Is the sheet names OK ?
            returnValue = My.Component.PreTest.IsSheetsNameOK(Resources, userWorkbook, workbookManager.SheetsNames)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

            ' Do all the cells have comment ?
            returnValue = My.Component.PreTest.IsCommentOK(Resources, userWorkbook, workbookManager.CommentCells)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_PreTest_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw e

        Finally
            userWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Return base result
        Return MyBase.PreTest()

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method will check if the file comply all parameters inserted in the 
    ''' documentalis quizz
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        ' Variable declaration
        Dim mySheet As Worksheet = Nothing
        Dim myRange As Range = Nothing
        Dim copyRange As Range = Nothing
        Dim singleCell As Range = Nothing

        ' Debut de la trace
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Does the cell C6 contain an hyperlink
            mySheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
            myRange = mySheet.Range("C6")

            ' Check if there is only one hyperlink in the cell C6
            If myRange.Hyperlinks.Count <> 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Check if the adress of the only one hyperlink is correct
            If myRange.Hyperlinks(1).Address Is Nothing OrElse _
               myRange.Hyperlinks(1).Address.ToLower() <> Resources.GetStringValue("File_DestinationName_2").ToLower() And _
               myRange.Hyperlinks(1).Address.ToLower() <> Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_2")).ToLower() And _
               Not (myRange.Hyperlinks(1).Address.ToLower().StartsWith("http") And myRange.Hyperlinks(1).Address.ToLower().EndsWith(Me.Resources.GetBaseStringValue("JalralorExercise_Folder").ToLower & "/" & Resources.GetStringValue("File_DestinationName_2").ToLower())) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' Check that the screen tip is not empty
            If myRange.Hyperlinks(1).ScreenTip = String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            ' If another cell than C6 in the cells B5 to D7 has a hyperlink we make an error
            copyRange = mySheet.Range("B5:D7")
            ' B5:D7 is 3 by 3 cells, so the eight neighbours of C6 are checked. Address() with
            ' default arguments returns the absolute form "$C$6", which is why the comparison
            ' uses dollar signs. A relative "C6" would never match, and the answer cell's own
            ' link would then fail the test.
            For Each singleCell In copyRange
                ' If the cell is not on the answer cell
                If singleCell.Address().ToString() <> "$C$6" Then
                    ' Check that the cell has a hyperlink
                    If singleCell.Hyperlinks.Count <> 0 Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")

                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    End If
                End If
            Next
            ' This is reached only when every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_Test_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw e

        Finally
            mySheet = Nothing
            myRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Unlike the other phases, the base Test is not called; Ready is returned directly.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method is used as the last tasks of the class
    ''' It's used for example to delete ask before starting a new test :
    ''' <para>
    ''' - the user file,
    ''' - close others files,
    ''' - auto enaible objects that have been used by the class like graphical 
    ''' effects, parfmon option or application
    ''' </para>
    ''' </summary>
    ''' <returns>Unit result code</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState

        ' Begin Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' Control before TestComplete
            Dim returnValue As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' if the state is not ready then supplementary tasks depending of the control should be done before exiting
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Verify if a running data exists
                If returnValue.ReadyState = ReadyState.EnuReadyState.None Then

                    ' Close all files in the working and template folders
                    Dim tempReturn As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If tempReturn.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return tempReturn
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue

            End If


            ' Is Excel in edit mode ?
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue
            End If

            ' Close the working file in the Eleve folder
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Close other files opened by the AU or other processes
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue
            End If


            ' Restaure user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Close an opened Word document
            CloseWordFile()
            ' Close all files in the working and template folders
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If returnValue.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8801_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw e
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing


        ' End of the trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Return base result
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
