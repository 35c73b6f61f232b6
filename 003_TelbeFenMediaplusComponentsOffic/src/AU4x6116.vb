' Runs one Excel exercise through the plugin lifecycle, and grades how the learner formatted cell
' A1 of the first sheet. PreInit checks the host application and saves the user's settings. Init
' copies the source workbook into the working folder and opens it, and InitComplete adds comment
' and active-cell setup and records the sheet layout. PreTest runs a chain of guard checks, Test
' scores the formatting, and TestComplete closes files and restores the saved settings. Two fields
' carry state between phases: userParameters goes from PreInit to TestComplete, and
' workbookManager goes from InitComplete to PreTest. So those phases must run in that order on the
' same instance.
Imports System.Reflection
Imports System.Windows.Automation

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Microsoft.Office.Interop.Excel


''' <summary>
''' Every phase follows the same error pattern. A WindowsApplicationException is rethrown unchanged,
''' and any other exception is wrapped in a new one that carries this class's error number for that
''' phase.
''' </summary>
Friend Class AU4x6116
    Inherits AssignedUnitModel

#Region " Class Members "
    ''' <summary>
    ''' User Parameters
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Objet contenant la liste de toute les cells Comment ainsi que les activeCells necessaires lors
    ''' de la tests des Activecells et des comments
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Exceptions propres à cette classe
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase and helper has its own code, which is assigned to ErrorNumber only when a
        ''' non-WindowsApplicationException is wrapped. This lets a caller tell which step failed.
        ''' </summary>
        AU4x6116_PreInit_Error = 12360415
        AU4x6116_Init_Error = 12360416
        AU4x6116_InitComplete_Error = 12360417
        AU4x6116_PreTest_Error = 12360418
        AU4x6116_Test_Error = 12360419
        AU4x6116_TestComplete_Error = 12360420
        AU4x6116_ModifyAttributes_Error = 12360445
        AU4x6116_ModifyColor_Error = 12360444
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Guid of UA
    ''' </summary>
    ''' <returns>Guid of UA</returns>        
    ''' <remarks>This function should not be overridden.</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Chemins utilisés par l'UA
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' Gives a typed view of the inherited pioPaths field. Init, PreTest and TestComplete
            ' get all their folders and files through this cast, so pioPaths must hold this Excel
            ' Paths type or the getter throws.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Pre-Initialisation
    ''' </summary>
    ''' <returns>
    ''' État de l'UA
    ''' </returns>        
    ''' <remarks>Méthode à surcharger</remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each exit path below calls FinTrace with the same method name, so every DebutTrace is
        ' closed whether the method returns early, succeeds or throws.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            ' If the application check fails, its state goes back to the caller before any common
            ' tasks run and before userParameters is set. In that case the field keeps its
            ' previous value, which is later passed to RestoreUserParameters in TestComplete.
            Dim state As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return state
            End If

            ' Appel des taches communes de pré-initialisation
            Dim processName As String = Me.Resources.ApplicationProcessName
            ' au101 is handed to CommonTasks as Nothing and is not read again in this method. The
            ' user parameters are saved only after CommonTasks returns without throwing.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)

            'Sauvegarde des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' A plain Throw keeps the original stack trace. Exceptions that are already
            ' WindowsApplicationException are not wrapped a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with a message naming the runtime type, and the
            ' original exception is kept as the inner one.
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_PreInit_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' This line is reached only when every step succeeded, so the base class decides the final
        ' ready state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Fichier Copy de la fenêtre
    ''' </summary>
    ''' <returns>
    ''' État de l'UA
    ''' </returns>        
    ''' <remarks>Méthode à surcharger</remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try
            ' Ici envoie les FileInfos pour init de frame.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' One FolderInfos describes the whole copy. Its source is the exercise's source folder
            ' and its destination is the working folder that the later phases use.
            folderInfos.SourceFolder = Paths.SourceFilePath

            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The source and destination file names come from resources. The same
            ' File_DestinationName_1 key is used again in Init, PreTest and TestComplete to find
            ' the copy, so the key must stay consistent.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy has to finish before the open below, because Excel opens the file in the
            ' working folder. The learner therefore edits the copy, and the source file is left as
            ' it was.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'Ouverture du fichier dans le dossier activité de l'ULP
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this workbook the ActiveWorkbook, and InitComplete and Test read
            ' the workbook only through ActiveWorkbook.
            workBook.Activate()

            'Agrandissement de la fenêtre
            If Not workBook Is Nothing Then
                ' The window that gets maximized is whatever ActiveWindow is after the activation
                ' above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Closing tasks for initialisation get the same working folder that received the copy.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_Init_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Clearing the locals drops this method's references to the Excel COM objects. No
            ' reference to the opened workbook is kept in a field.
            workBook = Nothing
            fileInfos = Nothing
            folderInfos = Nothing

            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Remplissage de la collection de noms des feuilles présentes dans le fichier d'origine
    ''' </summary>
    ''' <returns>
    ''' Version 4.40 : Modification du comptage des feuilles de calculs a traiter
    ''' </returns>        
    ''' <remarks>Méthode à surcharger</remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim i As Integer

        Try

            ' No path is used here. The method depends on Init having left the copied workbook
            ' active.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'On place les cellules qui doivent contenir un comment dans la collection CommentCells
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' Each entry pairs an integer key with a cell address, and D11 is registered under
            ' both key 1 and key 2. The lists are only appended to and are never cleared in this
            ' class, so running this method again would add duplicate entries.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            ' PreTest later passes the same CommentCells list to IsCommentOK, so the cells set up
            ' here are also the ones checked there.
            My.Component.InitComplete.CreateComment(Me.Resources, workBook, workbookManager.CommentCells)

            'On place les cellules Active dans la collection ActiveCells
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' A1 is registered under key 2 and B12 under key 1. The order of insertion is kept as
            ' written.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B12"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workBook, workbookManager.ActiveCells)

            ' This records a snapshot of the initial layout. PreTest compares the learner's
            ' workbook against this count and these names, to detect sheets that were added,
            ' removed or renamed.
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' The Sheets collection in Excel starts at 1, so the loop runs from 1 to Count. The
            ' cast assumes every sheet is a worksheet. A sheet of another kind would make CType
            ' throw, and that would be reported as an InitComplete error.
            For i = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the comments and active cells into the working file, so they are
            ' already there when the learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        Finally

            ' Libération des objets
            workBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Pré-test
    ''' </summary>
    ''' <returns>
    ''' État de l'UA
    ''' </returns>        
    ''' <remarks>Méthode à surcharger</remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim currentWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

            'Contrôles préalables
            Dim state As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every check in this method uses the same guard. The first state that is not Ok goes
            ' back to the caller unchanged, and the later checks are skipped, so the order of the
            ' checks sets which message the learner sees first.
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()
            ' The application is activated before the edit-mode check, so the check runs against
            ' the foreground Excel instance.
            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test si le fichier existe dans le répertoire de l'ULP
            'Récupération du classeur
            state = My.Component.PreTest.GetWorkBook(Me.Resources, currentWorkbook, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test si le fichier est masqué
            state = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Activation du classeur
            state = My.Component.PreTest.IsWorkBookActive(Me.Resources, currentWorkbook)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'On teste si le fichier de la solution aun le même nombre de feuilles de calculs que le fichier de l'apprenant

            state = My.Component.PreTest.IsSheetNumberOK(Me.Resources, currentWorkbook, Me.workbookManager.SheetsCount)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'On teste si les feuilles de la solution ont les même noms que celles du fichier de l'apprenant
            state = My.Component.PreTest.IsSheetsNameOK(Me.Resources, currentWorkbook, Me.workbookManager.SheetsNames)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Vérification de l'activel sheet
            state = My.Component.PreTest.IsSheetActive(Resources, currentWorkbook.Sheets(1))
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test sur la feuille des cellules comments
            state = My.Component.PreTest.IsCommentOK(Resources, currentWorkbook, workbookManager.CommentCells)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Test si la cellule de référence est vide
            state = My.Component.PreTest.IsEmptyCell(Resources, currentWorkbook.ActiveSheet, New String() {"A1"})
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

            'Vérifie que l'utilisation d'un thème a bien été supprimé.
            state = My.Component.PreTest.isThemeOK(Resources, currentWorkbook.Theme)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        Finally

            currentWorkbook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' This is reached only when every guard returned Ok.
        Return MyBase.PreTest

    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Test de la méthode OK
    ''' </summary>
    ''' <returns>
    ''' Renvoie l'etat du test
    ''' </returns>        
    ''' <remarks>Ne pas surcharger</remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim currentWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim currentWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim currentRange As Microsoft.Office.Interop.Excel.Range = Nothing


        ' A new Result is created before the Try block, so the caller's ByRef variable is replaced
        ' even if the test then throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try

            currentWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Sheets(1) is late-bound and is converted to Worksheet on assignment. Like the checks
            ' in PreTest, the grading always looks at the first sheet.
            currentWorksheet = currentWorkbook.Sheets(1)
            currentRange = currentWorksheet.Range("A1", Missing.Value)

            ' Excel returns DBNull for Bold or Italic when the formatting is mixed, for example
            ' when only some characters of A1 are bold. That case gives response A before any
            ' Boolean conversion is tried.
            If currentRange.Font.Bold Is System.DBNull.Value Or currentRange.Font.Italic Is System.DBNull.Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not CType(currentRange.Font.Bold, Boolean) Or Not CType(currentRange.Font.Italic, Boolean) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf currentRange.Font.Color Is System.DBNull.Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf currentRange.Font.Color.ToString <> "6369029" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Me.ModifyAttributes(currentWorksheet, New String() {"B1", "A2"}) OrElse Me.ModifyColor(currentWorksheet, New String() {"B1", "A2"}) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Only this branch scores 100. All the failing branches above still return an Ok
                ' state, so the score and message carry the verdict, not the ready state.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de test de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_Test_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally

            currentWorkbook = Nothing
            currentWorksheet = Nothing
            currentRange = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Checks each cell in every given address and returns True for the first cell whose font
    ''' colour is mixed or whose text form is not exactly "0". It returns False when all cells
    ''' match, or when refRange is empty.
    ''' </summary>
    Private Function ModifyColor(sheet As Worksheet, refRange() As String) As Boolean

        Dim currentRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim currentCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim address As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "ModifyColor")
        Try

            For Each address In refRange
                currentRange = sheet.Range(address, Missing.Value)

                ' A For Each over a Range visits every cell, so an address covering several cells,
                ' such as "B1:C2", would be checked cell by cell.
                For Each currentCell In currentRange
                    If currentCell.Font.Color Is System.DBNull.Value Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyColor", "True")
                        Return True
                    ElseIf currentCell.Font.Color.ToString <> "0" Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyColor", "True")
                        Return True
                    End If
                Next

            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyColor")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la couleur de la cellule", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_ModifyColor_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyColor")
            Throw newEx
        Finally

            currentRange = Nothing
            currentCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyColor", "False")
        Return False

    End Function

    ''' <summary>
    ''' Returns True for the first cell that is bold, italic, or mixed in either one, and False
    ''' otherwise. For example, if B1 is plain and A2 is italic only, the scan reaches A2, CType of
    ''' Italic gives True, and Test then reports response E.
    ''' </summary>
    Private Function ModifyAttributes(sheet As Worksheet, refRange() As String) As Boolean


        Dim currentRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim currentCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim address As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "ModifyAttributes")
        Try

            For Each address In refRange
                currentRange = sheet.Range(address, Missing.Value)

                For Each currentCell In currentRange
                    ' The DBNull test comes first, because CType on DBNull to Boolean would throw
                    ' instead of reporting a change.
                    If currentCell.Font.Bold Is System.DBNull.Value Or currentCell.Font.Italic Is System.DBNull.Value Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyAttributes", "True")
                        Return True
                    ElseIf CType(currentCell.Font.Bold, Boolean) Or CType(currentCell.Font.Italic, Boolean) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyAttributes", "True")
                        Return True
                    End If
                Next

            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyAttributes")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification des attributs gras et italique", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_ModifyAttributes_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyAttributes")
            Throw newEx
        Finally

            currentRange = Nothing
            currentCell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ModifyAttributes", "False")
        Return False

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>
    ''' État de l'UA
    ''' </returns>        
    ''' <remarks>Méthode à surcharger</remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            ' When the common checks return None in particular, files left open in the working and
            ' template folders are closed first. A failed close replaces the state that is
            ' returned, and any other state that is not Ok is returned unchanged.
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return result
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Test de présence du fichier en cours dans l'application
            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Fermeture du fichier copié
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des autres fichiers
            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Once the other files are closed, the settings saved in PreInit are restored. If
            ' PreInit returned early, userParameters still holds whatever value it had before.
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des fichiers restés ouverts dans le dossier activité de l'ULP
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            ' A last pass closes anything still open in the working or template folders after the
            ' parameters have been restored.
            If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6116_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' This is reached only when every close step returned Ok, and the base class then gives
        ' the final state.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
