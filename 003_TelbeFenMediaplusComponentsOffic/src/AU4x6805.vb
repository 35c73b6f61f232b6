' Grades one exercise in which the user exports a workbook to a web or mht file, by running the
' assigned-unit phases PreInit, Init, InitComplete, PreTest, Test and TestComplete in turn.
' PreInit checks the application and saves the user's Excel settings into userParameters, which
' TestComplete restores. Init copies the source workbook into the destination folder and opens it;
' InitComplete takes that open workbook as the active one, records its sheet names in
' workbookManager and saves the markers into it. PreTest refuses to go on while both export files
' exist, and Test finds or opens the export and runs the private checks in a fixed order, writing
' score and message into the result. Test reads the names recorded by InitComplete, and
' TestComplete releases workbookManager, so the phases must run in that order on one instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' Grading unit for one exercise. InitComplete plants markers in the working copy: a "JALRALOR"
''' custom property on every sheet and a hyperlink at Z100 on the first sheet only. Test then reads
''' the exported web or mht file back to see which markers survived. Each phase returns the first
''' non-Ok ready state it meets.
''' </summary>
Friend Class AU4x6805
    Inherits AssignedUnitModel

#Region "Declaration"

    ''' <summary>
    ''' Filled by PreInit only after the application check passes and the common tasks return.
    ''' TestComplete hands it to RestoreUserParameters, so if PreInit returned early it is still
    ''' Nothing at that point.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared between phases. InitComplete adds the active-cell entries and the sheet names, Test
    ''' and IsCorrectResultExport read SheetsNames(0), and TestComplete sets the field to Nothing in
    ''' its Finally block. A call to InitComplete, Test or IsCorrectResultExport on this instance
    ''' after TestComplete would therefore dereference Nothing.
    ''' </summary>
    Private workbookManager As New TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager


    ''' <summary>
    ''' Error numbers set on the wrapping exception in each method's general catch block. Only the
    ''' first member has an explicit value and each later one is one more than the one before, so
    ''' Init_Error is 12360882, Test_Error is 12360885 and IsPresentFile_Error is 12360890.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6805_PreInit_Error = 12360881
        AU4x6805_Init_Error
        AU4x6805_InitComplete_Error
        AU4x6805_PreTest_Error
        AU4x6805_Test_Error
        AU4x6805_TestComplete_Error
        AU4x6805_IsEntireExport_Error
        AU4x6805_IsExportSheet1_Error
        AU4x6805_IsCorrectResultExport_Error
        AU4x6805_IsPresentFile_Error
    End Enum

#End Region
    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

#Region "Property"
    '----------------------------------------------------------------------------------------------------
    ' Name : Paths
    ' Scope : Protected
    ' Read / Write : ReadWrite
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette propriété représente l'objet Paths du composant.
    '----------------------------------------------------------------------------------------------------
    Protected Property Paths as TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' Paths is used two ways in this class: as an object whose members give the source
            ' folder, the working-file paths and path formatting, and through Paths(Resources),
            ' which serves as the destination folder that Init copies into and where Test and
            ' IsPresentFile look for the export files.
            Return Me.pioPaths
        End Get
        Set(ByVal Paths as TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            Me.pioPaths = Paths
        End Set
    End Property


#End Region

#Region " PreInit "

    '----------------------------------------------------------------------------------------------------
    ' Name : PreInit
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise la pré-initialisation de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every DebutTrace here is paired with one FinTrace on each way out: early returns, both
        ' catch blocks and the normal end. A new return added to any phase needs its own FinTrace
        ' to keep the trace balanced.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' Test si le produit sur lequel est assigné l'unité possède la bonne application
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' A wrong application stops PreInit before the common tasks run and before the user
            ' parameters are saved, and the state from IsValidApplication is returned as it is.
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If

            ' Nom du processus de l'application
            Dim prcName As String = Resources.ApplicationProcessName

            ' Passed as Nothing to CommonTasks and not read again in this method.
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' Lancement des tâches PreInit communes.
            My.Component.PreInit.CommonTasks(prcName, au101)
            'enregistrement des paramétres utilisateur excel
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch wex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so an error number set deeper
            ' keeps its value instead of being replaced by PreInit_Error.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with
            ' PreInit_Error (12360881), logged through Trace.TraceError and thrown. The same wrap,
            ' tag, log and throw pattern recurs in every method below, each with its own number.
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_PreInit_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when every step above succeeded; the base class result then becomes
        ' PreInit's result.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    '----------------------------------------------------------------------------------------------------
    ' Name : Init
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise l'initialisation de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fInf As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos = Nothing
        Dim FoldersInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")


        Try

            'Copie du fichier sur lequel nous allons travailler dans le répertoire de travail
            FoldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' One copy job, from the source folder to the destination folder Paths(Resources),
            ' with a single file pair that copies File_SourceName_1 under the name
            ' File_DestinationName_1.
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Paths(Resources)
            fInf = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(fInf)
            ' The copy has to finish before the Open below, which opens the workbook by the
            ' working-file path built from the same destination name.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            'Ouverture du document
            Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            Workbook.Activate()
            If Not Workbook Is Nothing Then
                ' Maximizes the active window, which after Workbook.Activate is the window of the
                ' workbook just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized 'Maximise
            End If

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_Init_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wexc
        Finally
            ' Only the local references are cleared; the workbook itself stays open in Excel, and
            ' InitComplete depends on that by taking it as ActiveWorkbook.
            Workbook = Nothing
            fInf = Nothing
            FoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " InitComplete "

    '----------------------------------------------------------------------------------------------------
    ' Name : InitComplete
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise la post-initialisation de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Variables locales
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            ' No file is opened here: the workbook is whichever one is active, and the order of
            ' phases makes that the working copy opened and activated by Init.
            Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Two pairs, key 2 then key 1, both with cell address A1, are appended to the shared
            ' ActiveCells list and passed with the workbook to ActiveCell. The list lives in an
            ' instance field, so a second InitComplete call on the same instance would append them
            ' again.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, Workbook, workbookManager.ActiveCells)

            ' Names go in sheet order, so SheetsNames(0) holds the name sheet 1 had at setup; if
            ' that is "Data", an export whose sheet is named "DATA" still matches later, because
            ' Test and IsCorrectResultExport lowercase both sides before comparing.
            For i As Integer = 1 To Workbook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(Workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Every sheet carries the "JALRALOR" property. If it turns up on any sheet of the
            ' export, IsEntireExport treats the export as a whole-workbook export.
            For IndSheet As Integer = 1 To Workbook.Sheets.Count
                worksheet = Workbook.Sheets.Item(IndSheet)
                ' Only the property name is ever read back, by IsEntireExport; its value plays no
                ' part in any check.
                worksheet.CustomProperties.Add("JALRALOR", "")
            Next
            ' The variable is reused to point at sheet 1, so the hyperlink below goes on the first
            ' sheet only, after every sheet has received the property.
            worksheet = Workbook.Sheets.Item(1)
            ' The checks only count the hyperlinks in Z100 of the export's first sheet, so the
            ' link's address is never compared. The Save that follows stores both markers in the
            ' working copy, which is why an export made from it carries them.
            worksheet.Hyperlinks.Add(Anchor:=worksheet.Range("Z100"), Address:="")
            ' Sauvegarde du classeur
            Workbook.Save()

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_InitComplete_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wexc
        Finally
            ' Clears only local references; the workbook remains open for the user to work on and
            ' export.
            Workbook = Nothing
            worksheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "

    '----------------------------------------------------------------------------------------------------
    ' Name : PreTest
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise le pré test de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try


            ' Excel is activated only after the common tasks pass, and the edit-mode check runs
            ' only after that activation, because it concerns the application just brought
            ' forward.
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)

            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate()

            readyState = My.Component.PreTest.IsInEditMode(Resources)

            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' IsPresentFile only blocks the case where both export files exist; having neither is
            ' let through here and graded later by Test with Html_Response_A.
            readyState = Me.IsPresentFile(Resources)

            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_PreTest_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wexc
        Finally
            Workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    '----------------------------------------------------------------------------------------------------
    ' Name : Test
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise le test de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '          Interfaces.AssignedUnit.Result - Type énuméré correspondant au résultat des tests
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Déclaration des variables locales
        ' Workbook 
        Dim Workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' True only when this method opened the export itself. Such a workbook is closed before
        ' each graded return, while an export the user still has open is found by the loop below
        ' and left open.
        Dim delWorkbook As Boolean = False

        ' The caller's result is replaced with a new object before any check, so each graded
        ' return fills a fresh Result rather than one left over from an earlier call.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            'Si le fichier Web ou Mht n'existe pas
            If (System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))) = False And _
                System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))) = False) Then

                ' Le classeur n'existe pas, on renvoie un message, et on le référence comme un échec
                result.Score = 0
                ' With neither export file in the destination folder the score is 0 with
                ' Html_Response_A, and the ready state is still Ok: a missing export is a graded
                ' outcome, not an error.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'On essaye d'obtenir le document, s'il n'est plus ouvert, on essaye de l'ouvrir
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count

                ' Each open workbook's FullName is passed through formatLocalSkyDrivePath and
                ' encodePath, lowercased, and compared with the lowercased working-file path for
                ' either export name. The loop keeps the first match and stops, and letter case in
                ' the paths does not affect the match.
                If Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks(i).FullName, Resources, "")).ToLower = _
                   Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_2")).ToLower _
                  Or Paths.encodePath(Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks(i).FullName, Resources, "")).ToLower = _
                  Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_3")).ToLower Then

                    Workbook = My.Component.ApplicationManager.Application.Workbooks(i)

                    Exit For
                End If
            Next
            'Lorsqu'il n'y a pas qu'il n'est pas fermé, on retrouve le document ouvert
            If Workbook Is Nothing And System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))) = True Then
                'On ouvre le document Web
                Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2")))
                ' Opened by this method, so it must be closed before any return below.
                delWorkbook = True

            End If
            ' Runs only when nothing was found or opened so far, so when both files exist the web
            ' file wins; PreTest normally stops that case earlier through IsPresentFile.
            If Workbook Is Nothing And System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))) = True Then
                'On ouvre le document Mht
                Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3")))
                delWorkbook = True

            End If

            ' The whole-workbook check runs first. An export carrying the "JALRALOR" property on
            ' any sheet scores 0 with Html_Response_B, whatever its content.
            If Me.IsEntireExport(Workbook) Then 'Vérifie que l'export est un export entier

                ' The export is closed before the result is filled, but only when this method
                ' opened it.
                If delWorkbook Then Workbook.Close()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' With more than one sheet, the export gets Html_Response_D when its sheet 1 name
            ' differs, ignoring case, from SheetsNames(0). With exactly one sheet this check is
            ' skipped, and a wrong name is caught later by IsCorrectResultExport, which gives
            ' Html_Response_C instead.
            If Workbook.Sheets.Count <> 1 Then 'Vérifie le nombre de feuille

                If workbook.Sheets(1).Name.ToLower <> workbookManager.SheetsNames(0).ToLower Then 'Vérifie que le nom de la feuille soit conforme
                    If delWorkbook Then Workbook.Close()
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If


            'Vérifie que la feuille exportée soit la première
            If Not Me.IsExportSheet1(Workbook) Then

                ' Html_Response_D again, here for an export whose first sheet has no hyperlink in
                ' Z100, which is the case when a sheet other than the original first one was
                ' exported.
                If delWorkbook Then Workbook.Close()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie le résultat de l'export
            If Not Me.IsCorrectResultExport(Workbook) Then

                ' Reached when the export has other than one sheet, lacks the Z100 link, shows
                ' wrong values in B3 or I10, or has a different sheet name; each of these gives
                ' score 0 with Html_Response_C.
                If delWorkbook Then Workbook.Close()
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else

                ' All checks passed: score 100 with HtmlWellDone, and control falls through to the
                ' Ok return after the Try. For example, a one-sheet export named like the original
                ' first sheet, without the property, with the Z100 link and with B3 and I10 both
                ' showing 1 ends here.
                If delWorkbook Then Workbook.Close()
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If


        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_Test_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wexc
        Finally
            ' Libèration de la mémoire
            Workbook = Nothing

        End Try
        ' Ok is returned for every graded outcome; only exceptions leave Test without a ready
        ' state.
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    '----------------------------------------------------------------------------------------------------
    ' Name : TestComplete
    ' Scope : Public
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction réalise la post test de l'unité assignée.
    ' Return : AssignedUnit.ReadyState - Résultat de l'opération
    '----------------------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' When CommonTasks returns None, all files in the destination and template folders are
            ' closed first; if that closing fails its state is returned, otherwise the original
            ' None state is. Any other non-Ok state is returned without closing anything.
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'Fermeture de tous les documents ouvert 
                If (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim readyState2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If (readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return readyState2
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState

            End If

            ' Edit mode is checked again before any file is closed, since closing a workbook while
            ' a cell is being edited would not go through.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 3, True)

            ' Unlike CloseWorkingFile above, whose return value is not read, CloseOtherFiles stops
            ' the phase on a non-Ok state, and then the user parameters are not restored.
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            'restauration des paramétres utilisateur Excel
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture de tous les documents ouvert 
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Final sweep over the destination and template folders, run after the user parameters
            ' have been restored.
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_TestComplete_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wexc
        Finally
            ' Runs on every exit, early returns and exceptions included, so after TestComplete
            ' this instance has no workbookManager and the sheet names recorded by InitComplete
            ' are gone.
            workbookManager = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only when all closing steps returned Ok; the base class result becomes
        ' TestComplete's result.
        Return MyBase.TestComplete()

    End Function

#End Region


#Region " Méthodes privées"

    '----------------------------------------------------------------------------------------------------
    ' Name : IsEntireExport()
    ' Scope : Private
    '----------------------------------------------------------------------------------------------------
    ' Purpose :Vérifie que l'export soit entier
    ' Params :  WorkBook
    ' Return : Boolean - Logique correspondant au résultat de la vérification
    '              True   - Vérification réussie
    '              False   - Vérification échouée
    '---------------------------------------------------------------------------------------------------- 
    Private Function IsEntireExport(ByVal workbookWeb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        ' Returns True at the first sheet found with a custom property named "JALRALOR". Returns
        ' False only when no sheet of the export has one. The name match is exact, so case
        ' matters.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsEntireExport")
        Try

            ' Custom properties belong to each worksheet rather than to the workbook, so every
            ' sheet is searched. Each sheet is cast with DirectCast, so a sheet that is not a
            ' Worksheet raises InvalidCastException, which is wrapped with IsEntireExport_Error.
            For IndSheet As Integer = 1 To workbookWeb.Sheets.Count
                For IndCPrp As Integer = 1 To DirectCast(workbookWeb.Sheets.Item(IndSheet), Microsoft.Office.Interop.Excel.Worksheet).CustomProperties.Count
                    If DirectCast(workbookWeb.Sheets(IndSheet), Microsoft.Office.Interop.Excel.Worksheet).CustomProperties(IndCPrp).Name = "JALRALOR" Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "IsEntireExport", "True")
                        Return True
                    End If
                Next
            Next

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsEntireExport")
            Throw
        Catch ex As Exception

            Dim wexc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsEntireExport du point : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_IsEntireExport_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsEntireExport")
            Throw wexc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsEntireExport", "False")
        Return False
    End Function

    '----------------------------------------------------------------------------------------------------
    ' Name : IsExportSheet1()
    ' Scope : Private
    '----------------------------------------------------------------------------------------------------
    ' Purpose :Vérification que l'export à été fait depuis la première feuille
    ' Params :  WorkBook
    ' Return : Boolean - Logique correspondant au résultat de la vérification
    '              True   - Vérification réussie
    '              False   - Vérification échouée
    '----------------------------------------------------------------------------------------------------
    Private Function IsExportSheet1(ByVal workbookWeb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Dim cPrp As Microsoft.Office.Interop.Excel.CustomProperty = Nothing
        Dim _result As Boolean = False
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsExportSheet1")
        ' Only sheet 1 of the export is checked, and only for at least one hyperlink in Z100;
        ' names and cell values are left to Test and IsCorrectResultExport. InitComplete put the
        ' Z100 link on the original first sheet alone, so an export of any other sheet has none
        ' there.
        Try

            'Vérification du document
            If DirectCast(workbookWeb.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("Z100").Hyperlinks.Count = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "sheetsCorrect", "False")
                Return False
            End If
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsExportSheet1")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsExportSheet1 du point : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_IsExportSheet1_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsExportSheet1")
            Throw wexc
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "IsExportSheet1", "True")
        ' True needs only the hyperlink, so a one-sheet export of the first sheet passes this
        ' check whatever its content.
        Return True

    End Function

    '----------------------------------------------------------------------------------------------------
    ' Name : IsCorrectResultExport()
    ' Scope : Private
    '----------------------------------------------------------------------------------------------------
    ' Purpose :Vérification du résultat de l'export
    ' Params :  WorkBook
    ' Return : Boolean - Logique correspondant au résultat de la vérification
    '              True   - Vérification réussie
    '              False   - Vérification échouée
    '----------------------------------------------------------------------------------------------------
    Private Function IsCorrectResultExport(ByVal workbookMht As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsCorrectResultExport")
        Try

            ' Exactly one sheet is required, so a multi-sheet export that got past Test's name
            ' check and the hyperlink check is still rejected here with Html_Response_C.
            If workbookMht.Sheets.Count <> 1 Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport", "False")
                Return False
            End If

            'Vérification du document
            If DirectCast(workbookMht.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("Z100").Hyperlinks.Count = 0 Or _
               DirectCast(workbookMht.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("B3").Text.ToString <> "1" Or _
               DirectCast(workbookMht.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("I10").Text.ToString <> "1" Then
                ' Reached when Z100 has no hyperlink, or B3 or I10 does not display exactly "1".
                ' Range.Text is the displayed text, so a cell holding 1 but formatted to show
                ' "1.00" fails; VB's Or evaluates all three reads even when the first is already
                ' true.
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport", "False")
                Return False
            End If

            ' The name comparison needs the SheetsNames filled by InitComplete on this same
            ' instance; lowercasing both sides makes "Sheet1" and "sheet1" match.
            If DirectCast(workbookMht.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Name.ToLower <> workbookManager.SheetsNames(0).ToLower Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport", "False")
                Return False
            End If

        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectResultExport du point : " & Me.GetType.ToString(), ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_IsCorrectResultExport_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport")
            Throw wexc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectResultExport", "True")
        ' True only when all three groups of checks above passed.
        Return True
    End Function

    '----------------------------------------------------------------------------------------------------
    ' Name : IsPresentFile()
    ' Scope : Private
    '----------------------------------------------------------------------------------------------------
    ' Purpose : Cette fonction vérifie que le fichier a été exporté correctement
    ' Params :  V1.ResourceManager - Objet contenant les ressources de la classe
    '----------------------------------------------------------------------------------------------------
    Private Function IsPresentFile(ByVal resourceManager As V1.ResourceManager) As AssignedUnit.ReadyState
        ' The message content is filled only in the case where both export files exist.
        Dim Msg As New V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsPresentFile")
        Try
            'Si le fichier Web et Mht existe
            If (System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2"))) = True And _
                System.IO.File.Exists(System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_3"))) = True) Then

                ' File paths come from the Resources property, while the message texts come from
                ' the resourceManager parameter; PreTest passes Resources, so both read the same
                ' resources.
                With Msg
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsPresentFile", "ShowDialogAndStartAgain")
                ' ShowDialogAndStartAgain carries the warning box content, and PreTest returns
                ' this state unchanged, so grading does not go on while both the web and the mht
                ' file are in the destination folder.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, Msg)
            End If
        Catch wex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsPresentFile")
            Throw
        Catch ex As Exception
            Dim wexc As New WindowsApplicationException("Une erreur est survenue durant la vérification du nombre de listes dans une feuille", ex)
            wexc.ErrorNumber = enuExceptionNumber.AU4x6805_IsPresentFile_Error
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsPresentFile")
            Throw wexc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsPresentFile", "Ok")
        ' Ok for zero or one export file; the zero case is graded later by Test with
        ' Html_Response_A.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

End Class
