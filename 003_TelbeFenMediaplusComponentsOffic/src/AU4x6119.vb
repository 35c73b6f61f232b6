' Grades one Excel exercise: the learner must fill A1:C1 with palette index 20, fill A2 alone with
' index 37, leave the rest of A2:C2 and D1 unfilled, and set A1 to Verdana. PreInit saves the
' user's Excel parameters, and TestComplete restores them. Init copies the source workbook to a
' working folder and opens it. InitComplete records comments, selected cells, sheet count and
' sheet names in workbookManager. PreTest checks the open workbook against those records before
' Test scores it. Each phase wraps unexpected errors in a WindowsApplicationException with its own
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports ComponentB = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ComponentF = TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports ComponentT = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools


''' <summary>
''' The phase methods are called in the order PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete, and each phase depends on state left by an earlier one. Every exit path, normal or
''' exceptional, calls TraceHelp.FinTrace so that each DebutTrace has a matching end.
''' </summary>
Friend Class AU4x6119
    Inherits AssignedUnitModel

#Region " 1 - Déclarations de variables et structures : "

    'Structures, variables, objets de l'unité assignée :
    Private userParameters As ComponentT.UserParameters
    ''' <summary>
    ''' Holds state shared between phases: InitComplete fills its lists and sheet count, and PreTest
    ''' compares the live workbook against them. userParameters, declared above, is set in PreInit
    ''' and only read back in TestComplete.
    ''' </summary>
    Private workbookManager As New ComponentT.WorkbookManager

    ' Enumération des codes d'erreur
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each wrapping catch block sets its own code on the new exception, so a logged error
        ''' shows which phase or helper failed. Exceptions that are already
        ''' WindowsApplicationException are rethrown unchanged and keep their own number.
        ''' </summary>
        AU4x6119_PreInit_Error = 12360446
        AU4x6119_Init_Error = 12360447
        AU4x6119_InitComplete_Error = 12360448
        AU4x6119_PreTest_Error = 12360449
        AU4x6119_Test_Error = 12360450
        AU4x6119_TestComplete_Error = 12360451
        AU4x6119_ModifyColor_Error = 12360452
    End Enum

#End Region

#Region " 2 - Propriétés générales de l'unité assignée : "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Gives the inherited pioPaths field as the Excel component's Paths type, so WorkingFile,
    ''' SourceFilePath and TemplateFolder can be used. DirectCast throws if pioPaths holds any other
    ''' type. Me.Paths(Me.Resources) is the default indexed member and gives the working folder used
    ''' by Init and TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As ComponentF.Paths
        Get
            Return DirectCast(Me.pioPaths, ComponentF.Paths)
        End Get
        Set(ByVal value As ComponentF.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " 4 - Méthodes de l'unité assignée : "

#Region " 4.1 - Méthodes d'interface [IAssignedUnit]: "

    ''' <summary>
    ''' Returns the first non-Ok state from the application check. Otherwise it runs the shared
    ''' tasks and captures the user parameters before handing over to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.ReadyState

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
#Region " 4.1.1 - Tâches élémentaires du composant AssignedUnit : "

            'Vérification que l'application a bien été correctement sélectionnée par l'utilisateur
            Dim mrsReadyState As Base.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Stopping here means CommonTasks and SaveUserParameters never run, so userParameters
            ' stays unset for this run.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return mrsReadyState
            End If

#End Region

#Region " 4.1.2 - Tâches mutualisées du composant Mediaplus_Office_Component : "

            'Tâches mutualisées du composant Mediaplus_Office_Component : 
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

#End Region

#Region " 4.1.3 - Tâches spécifiques de l'unité assignée : "

            ' Récupération des paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters

#End Region

        Catch ex As WindowsApplicationException
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            ' Any non-application error becomes a WindowsApplicationException carrying the PreInit
            ' code, and the original is kept as the inner exception. It is logged through
            ' Trace.TraceError before being rethrown.
            Dim mwaeEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw mwaeEx
        End Try
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when every step above succeeded; the final ready state then comes from the
        ' base class.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the resource-named source file into the working folder, opens the copy, activates it
    ''' and maximises the window. It then runs the shared final tasks on that folder.
    ''' </summary>
    Public Overrides Function Init() As Base.ReadyState
        Dim mcbiSource As ComponentB.FileInfos
        Dim mfisFiles As ComponentB.FolderInfos
        Dim mworkBook As ExcelInterop.Workbook = Nothing

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

#Region " 4.2.2 - Tâches mutualisées du composant Mediaplus_Office_Component : "

            'Copie le fichier Source dans le dossier Destination : 
            mfisFiles = New ComponentB.FolderInfos
            mfisFiles.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder is the same one that TestComplete later empties through
            ' CloseAllFilesInJalralorFolders.
            mfisFiles.DestinationFolder = Me.Paths(Me.Resources)
            ' The destination name under key File_DestinationName_1 is reused by PreTest to find
            ' the working file. Changing the key here without changing it there would make
            ' GetWorkBook look for a different file.
            mcbiSource = New ComponentB.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            mfisFiles.FileInfosList.Add(mcbiSource)
            ComponentB.FileSystem.FileCopy(mfisFiles)

            'Ouvre le document Source : 
            mworkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activation matters because InitComplete and Test read Application.ActiveWorkbook
            ' rather than keeping this reference.
            mworkBook.Activate()

            'Modification de l'état de la fenetre Excel pour que "ActiveWindow.ActiveCell" renvoit un résultat => bug VBA
            If Not Nothing Is mworkBook Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

#End Region

            'Tâches finales :
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            Dim mwaeEx As WindowsApplicationException = ex
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw mwaeEx

        Finally
            ' Only the local references are dropped here; the workbook itself stays open in Excel
            ' for the later phases.
            mworkBook = Nothing
            mcbiSource = Nothing
            mfisFiles = Nothing
        End Try
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Works on the workbook that Init left active. It registers two comment cells and two selected
    ''' cells, has the shared helpers apply them, and records the sheet count and names. It then
    ''' saves, so the working copy on disk holds this prepared state.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.ReadyState
        Dim mworkBook As ExcelInterop.Workbook = Nothing
        Dim iCount As Integer

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
#Region " 4.3.2 - Tâches mutualisées du composant Mediaplus_Office_Component : "

            'Ouvre le document de travail : 
            mworkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Remplit la liste contenant les cellules ayant un commentaire :
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' The same address, D11, is stored under keys 1 and 2. PreTest's IsCommentOK receives
            ' this list unchanged and checks the comments against it.
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            'Créé les commentaires dans les cellules :
            My.Component.InitComplete.CreateComment(Me.Resources, mworkBook, Me.workbookManager.CommentCells)

            'Remplit la liste contenant les cellules actives :
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' Entries are appended, not replaced; key 2 maps to A1 and key 1 maps to F4 before
            ' ActiveCell applies them.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "F4"))

            'Sélectionne les cellules actives :
            My.Component.InitComplete.ActiveCell(Me.Resources, mworkBook, Me.workbookManager.ActiveCells)

            'Remplir la liste contenant le nombre de feuilles :
            Me.workbookManager.SheetsCount = mworkBook.Sheets.Count

            'Remplir la liste contenant le nom des feuilles :
            For iCount = 1 To mworkBook.Sheets.Count
                ' Excel's Sheets collection is 1-based, hence the loop from 1 to Count. A sheet
                ' that is not a Worksheet makes this cast throw, and the error then comes back
                ' wrapped with the InitComplete code.
                Me.workbookManager.SheetsNames.Add(CType(mworkBook.Sheets(iCount), ExcelInterop.Worksheet).Name)
            Next

            ' Saves through ActiveWorkbook, which here is the same workbook taken above.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

#End Region

        Catch ex As WindowsApplicationException
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw mwaeEx

        Finally
            mworkBook = Nothing
        End Try
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok, so later checks
    ''' can rely on earlier ones having passed. The sheet-count, sheet-name and comment checks
    ''' compare against what InitComplete stored, so InitComplete must have run first.
    ''' </summary>
    Public Overrides Function PreTest() As Base.ReadyState
        Dim mwkBook As ExcelInterop.Workbook = Nothing
        Dim mrsReadyState As Base.ReadyState

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
#Region " 4.4.2 - Tâches mutualisées du composant Mediaplus_Office_Component : "

            'Vérifie que le nom du produit est OK :
            mrsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Every early return closes the trace first, as the other phases do.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Se positionne sur l'application
            My.Component.ApplicationManager.Activate()

            'Vérifie que vous ne travaillez pas sur le document Source
            mrsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie que vous avez ouvert le workbook
            mrsReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, mwkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' mwkBook starts as Nothing and is only set through this call. The checks below use it
            ' and would fail without it.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie le Workbook ouvert est masqué :
            mrsReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie si le Workbook ouvert est actif :
            mrsReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, mwkBook)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie que le nombre de feuilles est OK :
            mrsReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, mwkBook, Me.workbookManager.SheetsCount)
            ' Compares against workbookManager.SheetsCount recorded in InitComplete; adding or
            ' removing a sheet in the exercise file moves the expected value with it.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie que le nom de des feuilles est OK :
            mrsReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, mwkBook, Me.workbookManager.SheetsNames)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie que vous avez bien sélectionné la bonne feuille :
            mrsReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(mwkBook.Sheets(1), ExcelInterop.Worksheet))
            ' Always checks the first sheet of the workbook, whatever sheet the exercise is about.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie si les commentaires existent :
            mrsReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, mwkBook, Me.workbookManager.CommentCells)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

            'Vérifie que le thème is OK
            mrsReadyState = My.Component.PreTest.isThemeOK(Me.Resources, mwkBook.Theme)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return mrsReadyState
            End If

#End Region

        Catch ex As WindowsApplicationException
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw mwaeEx

        Finally
            mwkBook = Nothing
        End Try
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the first worksheet of the active workbook in three stages: row 1 fill, then the
    ''' fills of A2:C2 and D1, then A1's font. A failed stage sets score 0 with a resource message
    ''' and still returns Ok; only exceptions make the phase fail. A full pass gives score 100 with
    ''' HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.ReadyState
        Dim mwkBook As ExcelInterop.Workbook = Nothing
        Dim mwksFeuille As ExcelInterop.Worksheet = Nothing
        Dim mrsReadyState As Base.ReadyState
        Dim iCpt As Integer = 0

        ' result is replaced before the Try block, so the caller never sees a Result left over
        ' from an earlier run.
        result = New Interfaces.AssignedUnit.Result

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            Dim iCol As Integer

            'Récupère le fichier Excel courant
            mwkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Récupère la feuille courante
            mwksFeuille = mwkBook.Worksheets(1)

            ' Asc and Convert.ToChar turn the column codes 65 to 67 back into the letters A, B and
            ' C, building addresses A1, B1 and C1.
            For iCol = Asc("A") To Asc("C")
                'Vérifie que l'on est bien sur la ligne 1 et si la cellule est colorée ou non
                If CInt(mwksFeuille.Range(CStr(Convert.ToChar(iCol)) & "1").Interior.ColorIndex) = ExcelInterop.Constants.xlColorIndexNone Then
                    ' One unfilled cell in A1:C1 ends the test at once with response A, even if
                    ' earlier cells were counted.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New Base.ReadyState(Base.ReadyState.EnuReadyState.Ok)
                ElseIf mwksFeuille.Range(CStr(Convert.ToChar(iCol)) & "1").Interior.ColorIndex.ToString = "20" Then
                    iCpt += 1
                End If
            Next

            ' Example: A1 and B1 at index 20 and C1 at index 6 give iCpt = 2, so the learner gets
            ' response B. Only all three at index 20 reach the next stage.
            If iCpt <> 3 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Base.ReadyState(Base.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que les couleurs sont bien modifiées
            If Me.ModifyColor(mwksFeuille, New String() {"A2:C2", "D1"}) = True Then
                ' ModifyColor returns True when the fills of A2:C2 or D1 are not as expected,
                ' which leads to response C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Base.ReadyState(Base.ReadyState.EnuReadyState.Ok)
            ElseIf mwksFeuille.Range("A1").Font.Name.ToString() <> "Verdana" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Base.ReadyState(Base.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when row 1, A2:C2, D1 and A1's font all passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw mwaeEx

        Finally
            mwkBook = Nothing
            mwksFeuille = Nothing
        End Try
        ' The trace is closed with "Ok" on success; the early returns above close it with the name
        ' of the response key instead.
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.ReadyState(Base.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the shared completion tasks, checks edit mode, closes the working file and the other
    ''' files, restores the saved user parameters and removes the temporary files, in that order.
    ''' The first non-Ok state from a step stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.ReadyState

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim mrsReadyState As Base.ReadyState
            mrsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks returns None, temporary files are still cleaned up. The None
                ' state is returned only if that cleanup succeeds; otherwise the cleanup's own
                ' state is returned.
                If mrsReadyState.ReadyState = Base.ReadyState.EnuReadyState.None Then
                    Dim mrsCloseState As Base.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If mrsCloseState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return mrsCloseState
                    End If
                End If
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return mrsReadyState
            End If

            ' Uses the same edit-mode check as PreTest, so the workbook is not closed while Excel
            ' is editing a cell.
            mrsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return mrsReadyState
            End If

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Ferme tous les autres fichiers
            mrsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' User parameters are restored only after the files are closed. A failure here returns
            ' before the restore, leaving the parameters as the exercise left them.
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return mrsReadyState
            End If

            '--Réinitialisation de l'environnement--

            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Destruction des fichiers temporaires :
            mrsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If mrsReadyState.ReadyState <> Base.ReadyState.EnuReadyState.Ok Then
                ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return mrsReadyState
            End If

        Catch ex As WindowsApplicationException
            Dim mwaeEx As WindowsApplicationException = ex
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw mwaeEx

        End Try
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region " 4.2 - Méthodes propres à cette classe : "

    ''' <summary>
    ''' Walks every cell of each address in refRange and returns True on the first cell whose fill
    ''' is not the expected one. Cell $A$2 must have palette index 37, and every other cell must
    ''' have no fill. False means all cells matched.
    ''' </summary>
    Private Function ModifyColor(ByVal sheet As ExcelInterop.Worksheet, ByVal refRange As String()) As Boolean
        Dim rangeSelected As ExcelInterop.Range = Nothing
        Dim rangeFor As ExcelInterop.Range = Nothing

        ComponentT.TraceHelp.DebutTrace(Me.GetType().ToString, "ModifyColor")
        Try

            For Each range As String In refRange
                rangeSelected = sheet.Range(range)
                For Each rangeFor In rangeSelected
                    ' Address with default arguments gives the absolute form, so A2 shows as
                    ' "$A$2" and is matched here.
                    If rangeFor.Address(, , ExcelInterop.XlReferenceStyle.xlA1) = "$A$2" Then
                        ' The empty Then branch is the accepted case: A2 at index 37 goes on to
                        ' the next cell.
                        If rangeFor.Interior.ColorIndex.ToString = "37" Then
                        Else
                            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "ModifyColor", "True")
                            Return True
                        End If
                    ElseIf CInt(rangeFor.Interior.ColorIndex) <> ExcelInterop.Constants.xlColorIndexNone Then
                        ' Example: with "A2:C2" and "D1", a B2 filled with any colour, or a D1
                        ' with any fill, returns True here.
                        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "ModifyColor", "True")
                        Return True
                    End If
                Next
            Next

        Catch ex As WindowsApplicationException
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "ModifyColor")
            Throw

        Catch ex As System.Exception
            Dim mwaeEx As WindowsApplicationException
            mwaeEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de l'alignement des cellules" & Me.GetType().ToString, ex)
            mwaeEx.ErrorNumber = enuExceptionNumber.AU4x6119_ModifyColor_Error
            System.Diagnostics.Trace.TraceError("Error : " & mwaeEx.ToString)
            ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "ModifyColor")
            Throw mwaeEx

        Finally
            rangeSelected = Nothing
            rangeFor = Nothing
        End Try
        ' Reached only when every cell in every given range matched, including an empty refRange.
        ComponentT.TraceHelp.FinTrace(Me.GetType().ToString, "ModifyColor", "False")
        Return False
    End Function

#End Region

#End Region

End Class
