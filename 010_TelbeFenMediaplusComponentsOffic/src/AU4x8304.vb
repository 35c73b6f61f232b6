Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x8304
    Inherits AssignedUnitModel

#Region " Exceptions Management "

    ''' <summary>
    ''' Each phase and each check has its own number, which is set on the wrapped exception when
    ''' an unexpected exception is caught. A WindowsApplicationException raised lower down is
    ''' rethrown unchanged and keeps its own number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8304_PreInit_Error = 64509958
        AU4x8304_Init_Error = 64509959
        AU4x8304_InitComplete_Error = 64509960
        AU4x8304_PreTest_Error = 64509961
        AU4x8304_Test_Error = 64509962
        AU4x8304_TestComplete_Error = 64509963
        AU4x8304_HasFormatConditions_Error = 64509964
        AU4x8304_HasManyFormatConditions_Error = 64509965
        AU4x8304_HasCorrectFormatConditionType_Error = 64509966
        AU4x8304_HasUniformFormatCondition_Error = 64509967
        AU4x8304_HasCorrectFormatCondition_Error = 64509968
        AU4x8304_HasCorrectFormat_Error = 64509969
    End Enum

#End Region

#Region " Member Variables "
    Private userParameters As Tools.UserParameters
    Private workbookManager As New Tools.WorkbookManager
#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base Paths only when it is accessed through this type. The cast fails
    ''' if pioPaths holds another kind of paths object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Overridables "

    ''' <summary>
    '''     Call when the AssignedUnit is Pre initialyzing
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' When the application check fails, the phase ends here, before the user
            ' parameters are saved.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            Dim processName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(processName, au101)
            ' Restored in TestComplete, so this field must keep its value until then.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch objException As WindowsApplicationException
            ' Exceptions that are already wrapped pass through untouched, so the innermost
            ' error number is kept. FinTrace runs on every exit path to match the DebutTrace
            ' call.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_PreInit_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewException
        End Try

        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''     Call when the AssignedUnit is Initialyzing
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Init")

        Dim objFileInfos As PluginComponent.FileInfos
        Try
            Dim objFolderInfos As New PluginComponent.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
                }
            ' Only the copy under File_DestinationName_1 is opened and graded. The file in the
            ' source folder is not opened.
            objFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfos)
            PluginComponent.FileSystem.FileCopy(objFolderInfos)

            'Ouverture du classeur à mesurer
            Dim objWorkbook0 As ExcelInterop.Workbook

            ' PreTest and TestComplete locate this same working file by the same destination
            ' name.
            objWorkbook0 = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            objWorkbook0.Activate()
            If Not objWorkbook0 Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_Init_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw objNewException
        Finally
            objFileInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''     Call when the AssignedUnit is 
    '''     Initialyzing, after the call of Init() function for all AssignedUnits.
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objWorkSheet As ExcelInterop.Worksheet = Nothing

        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajout de la cellule avec commentaire dans le WorkbookManager
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            'Ajoute une instruction à la cellule N22 de la feuille. 
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)

            ' Ajout de la cellule active dans le WorkbookManager
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G1"))
            'Affichage de la cellule active lors du choix de à ouverture. 
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)


            ' Ajout des valeurs de cellule dans le WorkbookManager
            objWorkSheet = objWorkbook.Sheets(1)
            For currentRow As Integer = 4 To 18
                workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("K" & currentRow, Convert.ToDouble(objWorkSheet.Range("K" & currentRow).Value)))
            Next

            ' The third argument of SmallScroll is ToRight, so this scrolls the window six
            ' columns to the right.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(, , 6)

            ' Ajout des noms de feuilles dans le WorkbookManager
            workbookManager.SheetsCount = objWorkbook.Sheets.Count
            For i As Integer = 1 To objWorkbook.Sheets.Count
                ' The cast assumes every sheet is a worksheet, so a chart sheet would make it
                ' fail. SheetsCount and these names are what PreTest compares against, so
                ' adding, removing or renaming a sheet blocks the test.
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            ' Saves the changes made above into the working file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_InitComplete_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewException
        Finally
            objWorkbook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    '''     Call when the AssignedUnit is PreTesting
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objReadyState As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            objReadyState = My.Component.PreTest.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate()

            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' objWorkbook is Nothing until this call, and every check below uses the workbook
            ' it provides.
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test du nombre de feuilles
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test les noms de feuilles du workbook
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test si une cellule est en mode édition
            objReadyState = My.Component.PreTest.IsValidCell(Resources, objWorkbook.Sheets(1), New String() {"K4:K18"})
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test si des cellules du tableau de référence ont été modifiées
            objReadyState = My.Component.PreTest.HasModifiedCells(Resources, objWorkbook.Sheets(1), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Test la présence du commentaire
            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_PreTest_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewException
        Finally
            objWorkbook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''     Call when the AssignedUnit is Testing. 
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks>
    '''     Test : 
    '''         - Si le formatage conditionnel n’est pas présent rapporte 0% et un message d’erreur.
    '''         - Si le formatage conditionnel est présent mais avec plusieurs conditions ; rapporte 0% et un message d’erreur. 
    '''         - Si le formatage conditionnel a une condition autre que celle demandée rapporte 0% et un message d’erreur. 
    '''             (Les candidats inventifs pourraient essayer de fractionner la plage de cellules. rapporte encore 0% et un message d’erreur)
    '''         - Si la condition n’est pas identique sur toute la plage rapporte 0% et un message d’erreur
    '''         - Si la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur.
    '''         - Si la mise en forme de la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur.
    '''         - si on teste K3,K19,J4,L4 qu’il n’a pas un formatage conditionnel; rapporte 0% et un message d’erreur
    '''         - sinon rapporte 100%
    ''' </remarks>
    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objWorksheet As ExcelInterop.Worksheet = Nothing
        Dim objRange As ExcelInterop.Range = Nothing
        Dim objCommon As New Tools.Common()
        ' result is replaced before anything is read, so every return path works on a new
        ' Result.
        result = New AssignedUnit.Result()
        ' Uses whichever workbook is active when Test runs. PreTest runs IsWorkBookActive on
        ' the working file before grading.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType.ToString, "Test")

        Try
            objWorksheet = objWorkbook.Sheets(1)
            objRange = objWorksheet.Range("K4:K18")

            ' 1.   Si le formatage conditionnel n’est pas présent rapporte 0% et un message d’erreur.
            If Not HasFormatConditions(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                ' A wrong answer is a graded result, not a fault. The state stays Ok with a
                ' score of 0, and only exceptions signal an error.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 2.   Si le formatage conditionnel est présent mais avec plusieurs conditions ; rapporte 0% et un message d’erreur. 
            If HasManyFormatConditions(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 3.   Si le formatage conditionnel a une condition autre que celle demandée rapporte 0% et un message d’erreur. 
            '      (Les candidats inventifs pourraient essayer de fractionner la plage de cellules. rapporte encore 0% et un message d’erreur)
            If Not HasCorrectFormatConditionType(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 4.   Si la condition n’est pas identique sur toute la plage rapporte 0% et un message d’erreur
            If Not HasUniformFormatCondition(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 5.   Si la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur.
            If Not HasCorrectFormatCondition(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 6.   Si la mise en forme de la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur.
            If Not HasCorrectFormat(objRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' 7.   si on teste K3,K19,J4,L4 qu’il n’a pas un formatage conditionnel; rapporte 0% et un message d’erreur
            For Each currentRange As String In New String() {"K3", "K19", "J4", "L4"}
                objRange = objWorksheet.Range(currentRange)
                If Not IsCorrectArea(objRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            '   sinon rapporte 100%
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_Test_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw objNewException
        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            objRange = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''     Call when the AssignedUnit is TestCompleting.
    '''     Do :
    '''         Closes all opened workbooks in Jalralor folders without saving.
    ''' </summary>
    ''' <returns>Indicated if the AU is in ready state, True by default.</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim objReadyState As AssignedUnit.ReadyState

            objReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On an Error state the files in the working and template folders are still
                ' closed. The original state is returned unless the closing itself fails.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Check Office is in excel edit mode ? 
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' The user settings saved in PreInit are restored before the last closing of the
            ' folder files.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_TestComplete_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    '''     Si le formatage conditionnel n’est pas présent rapporte 0% et un message d’erreur.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasFormatConditions(range As ExcelInterop.Range) As Boolean
        DebutTrace(Me.GetType.ToString, "HasFormatConditions")
        Try
            For Each cell As ExcelInterop.Range In range
                ' One cell without conditions fails the whole range, so all 15 cells of K4:K18
                ' must carry at least one rule.
                If cell.FormatConditions.Count = 0 Then
                    FinTrace(Me.GetType.ToString(), "HasFormatConditions", "False")
                    Return False
                End If
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasFormatConditions du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasFormatConditions_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasFormatConditions")
            Throw objNewException
        End Try

        FinTrace(Me.GetType.ToString, "HasFormatConditions", "True")
        Return True
    End Function

    ''' <summary>
    '''      Si le formatage conditionnel est présent mais avec plusieurs conditions ; rapporte 0% et un message d’erreur.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasManyFormatConditions(range As ExcelInterop.Range) As Boolean
        DebutTrace(Me.GetType.ToString, "HasManyFormatConditions")
        Try
            For Each cell As ExcelInterop.Range In range
                ' A cell's FormatConditions lists every rule whose range covers it, so two
                ' overlapping rules count here even if each was applied only once.
                If cell.FormatConditions.Count > 1 Then
                    FinTrace(Me.GetType.ToString(), "HasManyFormatConditions", "True")
                    Return True
                End If
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasManyFormatConditions du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasManyFormatConditions_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasManyFormatConditions")
            Throw objNewException
        End Try

        FinTrace(Me.GetType.ToString, "HasManyFormatConditions", "False")
        Return False
    End Function

    ''' <summary>
    '''     Si le formatage conditionnel a une condition autre que celle demandée rapporte 0% et un message d’erreur. 
    '''     (Les candidats inventifs pourraient essayer de fractionner la plage de cellules. rapporte encore 0% et un message d’erreur)
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasCorrectFormatConditionType(range As ExcelInterop.Range) As Boolean
        Dim fconditions As ExcelInterop.FormatConditions = Nothing
        Dim fcondition As Object = Nothing
        DebutTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
        Try
            For Each cell As ExcelInterop.Range In range
                fconditions = cell.FormatConditions
                ' Item and Type are read by late binding rather than by a cast to
                ' FormatCondition, so this check works whatever object type the first
                ' condition is. Item(1) exists here only because callers first confirm that
                ' the cell has at least one condition.
                fcondition = fconditions.GetType().InvokeMember("Item", System.Reflection.BindingFlags.InvokeMethod, Nothing, fconditions, New Object() {1})

                ' Steps 4 to 6 cast Item(1) to FormatCondition and rely on this check passing
                ' first.
                If CInt(fcondition.GetType().InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, fcondition, New Object() {})) <> 1 Then
                    FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "False")
                    Return False
                End If
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatConditionType du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasCorrectFormatConditionType_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType")
            Throw objNewException
        Finally
            fconditions = Nothing
            fcondition = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "HasCorrectFormatConditionType", "True")
        Return True
    End Function

    ''' <summary>
    '''     Si la condition n’est pas identique sur toute la plage rapporte 0% et un message d’erreur
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasUniformFormatCondition(range As ExcelInterop.Range) As Boolean
        Dim condOperator As Integer
        Dim condFormula As String = String.Empty
        DebutTrace(Me.GetType.ToString, "HasUniformFormatCondition")
        Try
            For Each cell As ExcelInterop.Range In range

                ' This cast holds only because steps 1 to 3 already passed. On its own it
                ' fails for a cell with no condition or with a condition of another type.
                Dim fcondition As ExcelInterop.FormatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                ' The reference operator and formula are taken from K4, which the loop visits
                ' first because a range enumerates from its top-left cell. If the graded range
                ' stops starting at K4, the comparison values are not set before the other
                ' cells are compared with them.
                If cell.Address = "$K$4" Then
                    condOperator = fcondition.Operator
                    condFormula = fcondition.Formula1.ToString()
                Else
                    If fcondition.Operator <> condOperator Or fcondition.Formula1 <> condFormula Then
                        FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "False")
                        Return False
                    End If
                End If

                fcondition = Nothing
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasUniformFormatCondition du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasUniformFormatCondition_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasUniformFormatCondition")
            Throw objNewException
        End Try

        FinTrace(Me.GetType.ToString, "HasUniformFormatCondition", "True")
        Return True
    End Function

    ''' <summary>
    '''     Si la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasCorrectFormatCondition(range As ExcelInterop.Range) As Boolean
        DebutTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
        Try
            For Each cell As ExcelInterop.Range In range
                Dim fcondition As ExcelInterop.FormatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                ' Each cell's single rule must have operator xlGreater and the formula text
                ' "=130". The text comparison is literal, so a rule whose formula is written
                ' differently does not pass, even if it gives the same value.
                If fcondition.Operator <> ExcelInterop.XlFormatConditionOperator.xlGreater Or fcondition.Formula1 <> "=130" Then
                    FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "False")
                    Return False
                End If

                fcondition = Nothing
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatCondition du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasCorrectFormatCondition_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition")
            Throw objNewException
        End Try

        FinTrace(Me.GetType.ToString, "HasCorrectFormatCondition", "True")
        Return True
    End Function

    ''' <summary>
    '''     Si la mise en forme de la condition n’est pas exactement la bonne, rapporte 0% et un message d’erreur.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasCorrectFormat(range As ExcelInterop.Range) As Boolean
        Dim border As ExcelInterop.Border = Nothing
        DebutTrace(Me.GetType.ToString, "HasCorrectFormat")
        Try
            For Each cell As ExcelInterop.Range In range

                ' Test de la cellule correcte
                Dim fcondition As ExcelInterop.FormatCondition = CType(cell.FormatConditions.Item(1), ExcelInterop.FormatCondition)
                Try
                    ' Or does not short-circuit, so every property is read even after a
                    ' mismatch. Reading an unset colour makes CInt throw, and the catch below
                    ' turns that into a failed check instead of an error. The DBNull tests
                    ' require the rule's pattern colour index and interior tint to be left
                    ' unset.
                    If CInt(fcondition.Font.ColorIndex) <> 9 Or CInt(fcondition.Font.Color) <> 393372 Or Not DBNull.Value.Equals(fcondition.Interior.PatternColorIndex) Or CInt(fcondition.Interior.Color) <> 0 Or Not DBNull.Value.Equals(fcondition.Interior.TintAndShade) Then
                        FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
                        Return False
                    End If
                Catch ex As Exception
                    FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
                    Return False
                End Try

                ' Test de la bordure
                For Each border In fcondition.Borders
                    border = border
                    ' Every border of the rule must have no line style, tint or weight set and
                    ' a colour of 0. There is no inner catch here, so a property read that
                    ' throws reaches the outer catch and ends with HasCorrectFormat_Error
                    ' rather than returning False.
                    If Not DBNull.Value.Equals(border.LineStyle) Or Not DBNull.Value.Equals(border.TintAndShade) Or Not DBNull.Value.Equals(border.Weight) Or CInt(border.Color) <> 0 Then
                        FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
                        Return False
                    End If
                Next

                fcondition = Nothing
            Next

        Catch objException As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw
        Catch objException As Exception
            Dim objNewException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormat du point : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = AU4x8304.enuExceptionNumber.AU4x8304_HasCorrectFormat_Error
            Trace.TraceError("Error : " & objNewException.ToString)
            FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw objNewException
        Finally
            border = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "CorrectFormat", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the cell is acceptable, that is when it fails any of the four checks
    ''' used on K4:K18. Returns False only when the cell carries the same rule type, condition
    ''' and format. A cell's FormatConditions include any rule whose range covers it, so a rule
    ''' applied to a range wider than K4:K18 shows up here. The count check is not run, so a
    ''' cell whose first rule matches is flagged even if it has further rules.
    ''' </summary>
    Private Function IsCorrectArea(range As ExcelInterop.Range) As Boolean
        DebutTrace(Me.GetType().ToString(), "IsCorrectRange")

        Try
            ' This early return also guards the checks below, which read Item(1) and would
            ' fail on a cell with no conditions.
            If Not HasFormatConditions(range) Then
                Return True
            End If
            ' Returns before HasCorrectFormatCondition and HasCorrectFormat cast Item(1) to
            ' FormatCondition, so those casts only run when the type equals 1.
            If Not HasCorrectFormatConditionType(range) Then
                Return True
            End If
            If Not HasCorrectFormatCondition(range) Then
                Return True
            End If
            If Not HasCorrectFormat(range) Then
                Return True
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw
        Catch ex As Exception
            Dim newException = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRange de la classe : " & Me.GetType.ToString(), ex)
            Trace.TraceError("Error : " & newException.ToString)
            FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw newException
        End Try

        FinTrace(Me.GetType.ToString, "IsCorrectRange", "True")
        Return False
    End Function

#End Region

End Class
