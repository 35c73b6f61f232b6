' Runs one Excel exercise through the phased lifecycle inherited from AssignedUnitModel. PreInit
' checks the host application and saves the user's settings. Init copies a source workbook into a
' working folder and opens it maximized. InitComplete records comments, active cells, the sheet
' count and the sheet names, then saves the workbook; PreTest checks the open workbook against
' that recorded state. Test grades the formula in B2 of the first sheet, and TestComplete closes
' files and restores the saved settings, so later phases depend on state left by earlier ones.
' Each phase traces entry and exit, rethrows WindowsApplicationException unchanged, and wraps any
' other exception with that phase's number from the enum.
#Region "Imports"

Imports APComponent = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports eWorkbook = Microsoft.Office.Interop.Excel.Workbook
Imports eRange = Microsoft.Office.Interop.Excel.Range
Imports eWorksheet = Microsoft.Office.Interop.Excel.Worksheet

#End Region

''' <summary>
''' PreInit, Init, InitComplete, PreTest and TestComplete return the base implementation's state
''' once their own steps succeed. Test instead returns its own Ok state and reports the grade
''' through its ByRef result.
''' </summary>
Friend Class AU4x8703
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Snapshot of user settings taken at the end of PreInit; TestComplete hands it to
    ''' RestoreUserParameters, so it is still Nothing if PreInit failed before SaveUserParameters.
    ''' </summary>
    Private m_userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Created once in the constructor and shared across phases: InitComplete fills its comment
    ''' cells, active cells, sheet count and sheet names, and PreTest compares the open workbook
    ''' against those same values.
    ''' </summary>
    Private m_workbookManager As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager

    ''' <summary>
    ''' Error numbers assigned to the wrapping WindowsApplicationException, one per lifecycle phase,
    ''' so a logged error identifies the phase in which it arose.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8703_PreInit_Error = 64510449
        AU4x8703_Init_Error = 64510453
        AU4x8703_InitComplete_Error = 64510454
        AU4x8703_PreTest_Error = 64510455
        AU4x8703_Test_Error = 64510456
        AU4x8703_TestComplete_Error = 64510457
    End Enum

    Public Sub New()
        m_workbookManager = New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager()
    End Sub

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths value; the getter casts it to the Excel component's
    ''' Paths type, so any value stored there must be of that type or Nothing. The indexed form
    ''' Paths(Resources) is used below as the working folder.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overriden Method"
    ''' <summary>
    ''' Returns the IsValidApplication state as soon as it is not Ok, before any common setup runs
    ''' or any user parameters are captured.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState 'IMediaplusAU
        Const cfunName = "PreInit"
        Dim applicationProcess As String = Nothing
        Dim au101Infos As APComponent.PreInit.AU101 = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), cfunName)

        Try
            '1. Vérification de la validité de l'application
            Dim returnState As ReadyState = APComponent.PreInit.IsValidApplication(Resources)
            ' Every early exit in this class closes the trace with FinTrace before returning, so
            ' each DebutTrace has a matching end entry.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If
            applicationProcess = Resources.ApplicationProcessName

            '2. Réalisation des Initialisations communes à l'AU
            APComponent.PreInit.CommonTasks(applicationProcess, au101Infos)

            'Alimentation de UserParameters et sauvegarde des paramètres
            m_userParameters = APComponent.PreInit.SaveUserParameters()
        Catch exp As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its own error number and stack trace.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped with the PreInit error number and logged through
            ' Trace before being thrown, so callers of this phase receive only the application
            ' exception type.
            Dim exc As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.[GetType]().ToString()), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_PreInit_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
        ' Reached only when every step above succeeded; the final state then comes from the base
        ' class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source workbook into the working folder, opens the copy in the Excel instance
    ''' held by ApplicationManager, maximizes its window and runs the shared closing tasks for this
    ''' phase.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState 'IMediaplusAU
        Const cfunName = "Init"
        Dim Folders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim Files As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), cfunName)

        Try
            'Définition du Fichier à Copier
            Folders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(Resources)
            }
            ' A single source and destination pair is registered, both names read from the _1
            ' resource keys; the same destination name is used later by Init, PreTest and the hide
            ' check to locate the working file.
            Files = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            Folders.FileInfosList.Add(Files)
            ' The copy must complete before the Open call below, which opens the copied file by
            ' its destination name inside Paths.WorkingFile.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(Folders)


            'Ouvrir un fichier classeur
            Dim workbook As eWorkbook = APComponent.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Activating makes this the ActiveWorkbook, which InitComplete and Test read later
            ' instead of keeping a reference to it.
            workbook.Activate()
            'Maximiser la fenêtre du classeur
            If (Not workbook Is Nothing) Then
                ' ActiveWindow is used here because, after Activate, it belongs to the workbook
                ' just opened.
                APComponent.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Réalisation des Initialisations communes de clotures de l'AU
            APComponent.Init.FinalTasks(Paths(Resources))


        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw
        Catch exp As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_Init_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw exc
        Finally
            Files = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cfunName = "InitComplete"
        Dim workbook As eWorkbook = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), cfunName)

        Try
            ' The workbook opened and activated by Init is reached only through ActiveWorkbook, so
            ' it has to still be the active one when this phase starts.
            workbook = APComponent.ApplicationManager.Application.ActiveWorkbook

            'Création des commentaires
            Dim cellCommentList As List(Of System.Collections.Generic.KeyValuePair(Of Integer, String)) = m_workbookManager.CommentCells
            ' cellCommentList is the manager's own CommentCells list, not a copy, so these pairs
            ' of an integer and a cell address such as (1, "D8") are exactly what CreateComment
            ' below and IsCommentOK in PreTest read.
            cellCommentList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "D8"))
            cellCommentList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "K84"))
            cellCommentList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(3, "G21"))

            ' The manager's list is passed directly, the same object filled through
            ' cellCommentList above.
            APComponent.InitComplete.CreateComment(Resources, workbook, m_workbookManager.CommentCells)

            ''Activer les cellules
            Dim cellActiveList As List(Of System.Collections.Generic.KeyValuePair(Of Integer, String)) = m_workbookManager.ActiveCells
            ' Like the comment list, these additions go straight into the manager's ActiveCells
            ' collection, which ActiveCell below receives.
            cellActiveList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(3, "A1"))
            cellActiveList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(2, "A80"))
            cellActiveList.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))

            APComponent.InitComplete.ActiveCell(Resources, workbook, m_workbookManager.ActiveCells)

            ''Nombre de feuilles
            m_workbookManager.SheetsCount = workbook.Sheets.Count

            'Nom des feuilles
            For wsCount As Integer = 1 To workbook.Sheets.Count
                ' Excel sheets are indexed from 1, hence the loop bounds; names are appended in
                ' sheet order, which PreTest checks for both the names and their order.
                m_workbookManager.SheetsNames.Add(CType(workbook.Sheets(wsCount), eWorksheet).Name)
            Next

            ''Sauvegarder classeur
            APComponent.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw
        Catch exp As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString(), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_InitComplete_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw exc
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in a fixed order and returns the first non-Ok state unchanged.
    ''' workbook starts as Nothing and is supplied only through GetWorkBook, so that step must come
    ''' before every check that reads it.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cfunName = "PreTest"
        Dim returnState As ReadyState
        Dim workbook As eWorkbook = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), cfunName)

        Try
            '1. Réalisation des préTests communs à l'AU
            returnState = APComponent.PreTest.CommonTasks(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            '2. Activation de l'application Excel
            APComponent.ApplicationManager.Activate()

            '2. Test de la validité du Mode Edition
            returnState = APComponent.PreTest.IsInEditMode(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If


            ''3. Test de la validité du Workbook
            returnState = APComponent.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook receives the working file path built from the same destination name Init
            ' opened, along with the Paths object.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''4. Test du masquage du Workbook
            returnState = APComponent.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            '5. Test de l'activation du Workboook
            returnState = APComponent.PreTest.IsWorkBookActive(Resources, workbook)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            '5. Test du nombre de WorkSheets
            returnState = APComponent.PreTest.IsSheetNumberOK(Resources, workbook, m_workbookManager.SheetsCount)
            ' The sheet count compared here is the one InitComplete recorded, not a fixed number,
            ' so it reflects the workbook as it was right after setup.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''6. Test du nom et de l'ordre des WorkSheets
            returnState = APComponent.PreTest.IsSheetsNameOK(Resources, workbook, m_workbookManager.SheetsNames)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''7. Test de l'activation de la feuille 1
            returnState = APComponent.PreTest.IsSheetActive(Resources, CType(workbook.Sheets(1), eWorksheet))
            ' The first sheet is taken by index, the same sheet whose cells B1 and B2 are checked
            ' below and graded in Test.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''8. Test des commentaires
            returnState = APComponent.PreTest.IsCommentOK(Resources, workbook, m_workbookManager.CommentCells)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''9. Cellule B1
            returnState = APComponent.PreTest.IsEmptyCell(Resources, CType(workbook.Sheets(1), eWorksheet), New String() {"B1"})
            ' B1 is checked for emptiness, then validity, then DateTime type, in that order; Test
            ' casts B1 directly to DateTime when it adds 78 days, so these checks stand between
            ' the user's input and that cast.
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            ''10. Cellule B1
            returnState = APComponent.PreTest.IsValidCell(Resources, CType(workbook.Sheets(1), eWorksheet), New String() {"B1"})
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            'Contrôle de la cellule B1, qui est une date
            returnState = APComponent.PreTest.TypeCellsOk(Resources, CType(workbook.Sheets(1), eWorksheet), New String() {"B1"}, "DateTime", False)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw
        Catch exp As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString(), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_PreTest_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw exc
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
        ' Only when all checks return Ok does the base PreTest decide the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the first sheet of the active workbook. B2 must hold a formula, must not evaluate to
    ''' an error, and its value must be a DateTime exactly 78 days after B1. Each non-exception
    ''' outcome returns an Ok ReadyState, and the verdict is carried only in result's Score, 0 or
    ''' 100, and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim worksheet As eWorksheet = Nothing
        Dim rang As eRange = Nothing
        Dim COffice As New Tools.Common

        ' result is replaced before any check, so a caller's previous object is discarded even
        ' when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            worksheet = CType(APComponent.ApplicationManager.Application.ActiveWorkbook.Sheets(1), eWorksheet)
            rang = worksheet.Range("B2")
            ' HasFormula is read through CBool because Excel returns it as an Object; a constant
            ' typed into B2 gets the Html_Response_SRF message.
            If CBool(rang.HasFormula) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' IsXLCVErr and IsErrorValue are separate checks from Tools.Common, but both lead to
            ' the same Html_Response_B message and a score of 0.
            If COffice.IsXLCVErr(rang) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If COffice.IsErrorValue(rang) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Test de la valeur de B2
            If Not TypeOf (rang.Value()) Is DateTime OrElse DateTime.Compare(CType(rang.Value(), DateTime), CType(worksheet.Range("B1").Value, DateTime).AddDays(78)) <> 0 Then
                ' OrElse stops evaluation when B2 is not a DateTime, so the cast of B2 in Compare
                ' never runs on another type. Compare is exact: if B1 holds day D at midnight, B2
                ' must be D plus 78 days at midnight; one day more, or any differing time of day,
                ' leads here with Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A score of 100 is reached only after the formula, both error checks and the date
            ' comparison have all passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType().ToString()), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_Test_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        Finally
            worksheet = Nothing
            rang = Nothing
            COffice = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' The Ok returned here carries no grade; the score was already written into result above.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes down the exercise: common tasks, an edit-mode check, closing the working file and any
    ''' other open files, restoring saved user parameters, and finally
    ''' CloseAllFilesInJalralorFolders on the working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Const cfunName = "TestComplete"

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), cfunName)

        Try
            '1. Réalisation des testCompletes communs à l'AU
            Dim returnState As Client.Plugin.Base.AssignedUnit.ReadyState = APComponent.TestComplete.CommonTasks(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' A None state from CommonTasks still triggers the folder cleanup; if that cleanup
                ' is not Ok its state is returned, otherwise the original None state is returned
                ' below.
                If returnState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = APComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (closeState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

            '2. Test de la validité du Mode Edition
            returnState = APComponent.PreTest.IsInEditMode(Resources)
            If returnState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If


            'Fermer le fichier en cours
            APComponent.TestComplete.CloseWorkingFile(Resources, 1, True)

            '' Fermer tous les fichiers supplémentaires
            Dim closeOtherFilesState As ReadyState = APComponent.TestComplete.CloseOtherFiles(Resources)

            ' The value returned by CloseWorkingFile is not inspected; among these two closing
            ' calls, only the CloseOtherFiles state can stop the sequence here.
            If closeOtherFilesState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return closeOtherFilesState
            End If

            ''2. Restoration des Paramètres Utilisateurs
            APComponent.TestComplete.RestoreUserParameters(m_userParameters)

            ' This runs after RestoreUserParameters, so a non-Ok state returned here still leaves
            ' the user's settings already restored.
            returnState = APComponent.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (returnState.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
                Return returnState
            End If

        Catch exp As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw
        Catch exp As Exception
            Dim exc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString(), exp)
            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x8703_TestComplete_Error)
            Trace.TraceError("Error : " + exc.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
            Throw exc
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), cfunName)
        ' Reached only when the common tasks, edit-mode check, file closing and folder cleanup all
        ' returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
