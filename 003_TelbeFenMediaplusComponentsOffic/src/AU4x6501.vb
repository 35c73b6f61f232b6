' Drives one assigned unit through the plugin life cycle on an Excel workbook. PreInit checks the
' host application and saves user settings, and Init copies a source workbook and opens the copy.
' InitComplete adds a comment and an active cell and records the sheet layout, and PreTest checks
' that the workbook still matches that layout. Test grades cell C1 of the first sheet, and
' TestComplete closes files and restores the saved settings. PreTest reads what InitComplete
' stored in workbookManager, and TestComplete restores the userParameters that PreInit saved. Each
' phase rethrows WindowsApplicationException unchanged, wraps any other exception with that
' phase's error number, and returns any non-Ok state from the shared helpers at once.
Option Explicit On
Option Infer Off
Option Strict Off

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports pio = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports xl = Microsoft.Office.Interop.Excel

Friend Class AU4x6501
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set only by PreInit, and only when the application check passes. TestComplete hands it to
    ''' RestoreUserParameters, so if PreInit returned early it is still Nothing there.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created once in the constructor and filled in InitComplete. PreTest reads it, and
    ''' TestComplete sets it to Nothing once it has got through. After TestComplete this instance cannot run
    ''' InitComplete or PreTest again.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager
    Public Sub New()
        workbookManager = New Tools.WorkbookManager
    End Sub

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Wraps pioPaths. Callers use it both as Paths(Resources), which goes through the default
    ''' member of the returned object to get the working folder, and through WorkingFile and
    ''' TemplateFolder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " PreInit "
    ''' <summary>
    ''' Error numbers for the wrapped exceptions. Each member after the first takes the next
    ''' integer, so Init_Error is 12360587 and TestComplete_Error is 12360591.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6501_PreInit_Error = 12360586
        AU4x6501_Init_Error
        AU4x6501_InitComplete_Error
        AU4x6501_PreTest_Error
        AU4x6501_Test_Error
        AU4x6501_TestComplete_Error
    End Enum

    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim enuReadyState As ReadyState
        Try
            'Vérification que c'est la bonne application
            enuReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok result from the application check is returned before CommonTasks and
            ' SaveUserParameters run, which leaves userParameters unset.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState
            End If

            'Taches communes avant exercice pour toutes les unités affectées
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            'tâches particulières avant exercice  AFFECTEES à la classe
            'Sauvegarde des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters


        Catch wae As WindowsApplicationException
            ' Exceptions already of the plugin's own type pass through unchanged. This catch must
            ' stay before the general one, or they would be wrapped a second time under the phase
            ' number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' When every step succeeds, the base class supplies the ready state that is returned.
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "
    Public Overrides Function Init() As ReadyState
        Dim pioFileInfos As pio.FileInfos
        Dim pioFolderInfos As pio.FolderInfos
        Dim d As xl.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' fichier client à copier
            pioFolderInfos = New pio.FolderInfos
            ' The copy job names one file. The file called by the File_SourceName_1 resource in
            ' the source folder is copied into the folder that Paths gives for Resources, under
            ' the File_DestinationName_1 name.
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths(Resources)
            pioFileInfos = New pio.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            pio.FileSystem.FileCopy(pioFolderInfos)

            ' Opens the copy, not the source, through the same destination name. PreTest later
            ' looks up this same working file path.
            d = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            d.Activate()

            If d IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches communes - fermeture des fichiers ouverts
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Runs on every exit path, including the rethrows, and drops the local references.
            d = Nothing
            pioFileInfos = Nothing
            pioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function
#End Region

#Region " InitComplete "
    Public Overrides Function InitComplete() As ReadyState
        Dim d As xl.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim i As Integer
            ' Works on whichever workbook is active, which after Init is the opened copy. H24 is
            ' recorded under key 1 in CommentCells before CreateComment reads that list, and A1 is
            ' recorded in ActiveCells before ActiveCell reads it. PreTest later checks
            ' CommentCells again.
            d = My.Component.ApplicationManager.Application.ActiveWorkbook

            'collection des cellules à traiter dans le classeur
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            'Tache commune InitComplete : liste des commentaires
            'dans le classeur à créer
            My.Component.InitComplete.CreateComment(Resources, d, workbookManager.CommentCells)

            'collection des cellules actives à traiter dans le classeur
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            'Tache commune InitComplete : qui met les cellules
            'dans le classeur à l'état actif
            My.Component.InitComplete.[ActiveCell](Resources, d, workbookManager.ActiveCells)

            'Initilisation de la collection de nom de feuilles
            workbookManager.SheetsCount = d.Sheets.Count
            ' Excel sheet indexes start at 1. A workbook with three sheets therefore stores the
            ' names of sheets 1, 2 and 3 in that order. CType fails on a sheet that is not a
            ' worksheet, and that failure is wrapped as InitComplete_Error.
            For i = 1 To d.Sheets.Count
                workbookManager.SheetsNames.Add(CType(d.Sheets(i), xl.Worksheet).Name)
            Next
            ' Saving writes the new comment and active cell into the working file before the test
            ' phases begin.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            d = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "
    Public Overrides Function PreTest() As ReadyState
        Dim enuReadyState As ReadyState
        Dim d As xl.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Taches communes avant exercice pour toutes les unités affectées
            enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first non-Ok state it meets, so the later checks only run on
            ' a workbook that passed all earlier ones.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérification que l'on est bien en mode édition
            'Pour les applications MSOffice
            My.Component.ApplicationManager.Activate()
            ' ApplicationManager.Activate runs just before this, so the edit-mode check is made on
            ' the activated application.
            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Récupération du classeur contenu par le fichier de travail de l'unité
            '-----------------------------------------------------------------------
            enuReadyState = My.Component.PreTest.GetWorkBook(Resources, d, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' d is passed to GetWorkBook along with the working file path. Only the checks after
            ' this one read d, so this step must come before them.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            enuReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérifie que le classeur est actif
            enuReadyState = My.Component.PreTest.IsWorkBookActive(Resources, d)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérification que le nombre de feuilles est correct
            enuReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, d, workbookManager.SheetsCount)
            ' The sheet count, the sheet names and the comment checks compare the workbook against
            ' the values InitComplete stored in workbookManager. They need InitComplete to have
            ' run on this same instance.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérification que les noms de feuilles sont corrects
            enuReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, d, workbookManager.SheetsNames)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Vérification que les commentaires sont bien présents en tant que texte
            enuReadyState = My.Component.PreTest.IsCommentOK(Resources, d, workbookManager.CommentCells)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            d = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region " Test "
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim d As xl.Workbook = Nothing
        Dim feuille As xl.Worksheet = Nothing
        Dim plage As xl.Range = Nothing
        Dim common As New Tools.Common

        ' result is replaced with a fresh Result before anything else, so a score from an earlier
        ' call is never returned.
        result = New AssignedUnitInterfaces.Result
        ' ActiveWorkbook is read before the Try, so an exception here reaches the caller without
        ' the Test_Error number.
        d = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Only cell C1 of the first sheet is graded. The branches are tried in order, and the
            ' first match sets the message.
            feuille = d.Sheets(1)
            plage = feuille.Range("C1")
            'Traitement
            If plage.Value Is Nothing OrElse plage.Value.ToString = String.Empty Then
                ' The empty and Nothing case comes first, so the Substring(0, 1) check below never
                ' runs on an empty string, where it would throw.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Each early return still runs the Finally block. Every branch returns Ok, so a
                ' wrong answer is reported through the score, not the ready state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            ElseIf common.IsXLCVErr(plage) Then
                ' Excel error values are caught before the text checks, so the "O" and number
                ' comparisons are never made on an error value.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            ElseIf plage.Value.ToString.Substring(0, 1) = "O" Then
                ' Any value whose text starts with a capital O scores 0. The comparison is
                ' case-sensitive, so a leading lower-case o falls through to the next branch.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            ElseIf "09854895".Substring(1) = plage.Value.ToString Then
                ' "09854895".Substring(1) is "9854895", the same text without its leading zero. A
                ' numeric cell holding 9854895 gives that text through ToString and lands here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            ElseIf "09854895" <> plage.Value.ToString Then
                ' Any text that matches neither string ends here, for example "9854896", or
                ' "09854895" with a trailing space.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            Else
                ' Only the exact text 09854895, as in a cell stored as text, reaches full marks.
                ' The Ok state for this branch is returned at the end of the method.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            d = Nothing
            feuille = Nothing
            plage = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As ReadyState
        Dim enuReadyState As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches communes - fermeture des fichiers ouverts
            enuReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On Cancel, files in the Jalralor and Template folders are still closed before
                ' Cancel is returned. If that closing fails, its own state is returned instead.
                ' Other non-Ok states return without closing anything.
                If enuReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Recherche des classeurs ouverts dans les dossiers Template et fichiers Jalralor
                    Dim enuCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If enuCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            ' The edit-mode check from PreTest is reused here. A non-Ok state returns before the
            ' working file is closed and before user parameters are restored.
            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If
            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres fichiers ouverts
            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The result of CloseWorkingFile is not checked, so here only CloseOtherFiles can stop
            ' the method. When it does, RestoreUserParameters and the folder sweep are both
            ' skipped.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Recherche des classeurs ouverts dans les dossiers Template et fichiers Jalralor
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This final sweep of the Jalralor and Template folders runs after the user parameters
            ' are restored. Its state is the last that can stop the method before workbookManager
            ' is released.
            If enuReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6501_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region
End Class
