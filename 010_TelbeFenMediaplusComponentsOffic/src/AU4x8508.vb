' Runs one Excel exercise through the lifecycle that AssignedUnitModel defines: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Shared work is delegated to My.Component helpers,
' and every phase except Test ends by calling the base method. Init copies the exercise workbook
' into the working folder and opens it. InitComplete records a baseline in workbookManager: sheet
' count and names, a comment cell, an active cell, and the values of J5, J8 and J9. PreTest
' captures what the evaluation dialog reports and checks the baseline, Test scores the captured
' text, and TestComplete closes files and restores the settings saved in PreInit.
Imports System.Globalization
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Extensions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' The phases must run in order, because fields filled by one phase are read by later ones:
''' userParameters, workbookManager, evaluationVisible, cellule and formule. PreTest and Test only
''' give meaningful results after InitComplete has recorded the baseline.
''' </summary>
Friend Class AU4x8508
    Inherits AssignedUnitModel

#Region " Enum "
    ''' <summary>
    ''' Error numbers attached to exceptions wrapped by the catch-all handlers. Each lifecycle
    ''' method sets its own member, so the number identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8508_PreInit_Error = 64510398
        AU4x8508_Init_Error = 64510399
        AU4x8508_InitComplete_Error = 64510400
        AU4x8508_PreTest_Error = 64510401
        AU4x8508_Test_Error = 64510402
        AU4x8508_TestComplete_Error = 64510403
    End Enum
#End Region

#Region " Variables Membres "

    ' Objets 
    Private userParameters As UserParameters
    ''' <summary>
    ''' Baseline holder. InitComplete fills its comment cells, active cells, sheet count, sheet
    ''' names and reference values. PreTest compares the workbook against them, and TestComplete
    ''' drops the instance.
    ''' </summary>
    Private workbookManager As New WorkbookManager

    ' Valeur de retour
    Private evaluationVisible As Boolean = False
    ''' <summary>
    ''' Address returned by dialogue.GetEvaluateFormulaInfo in PreTest. Test compares it against the
    ''' J9 cell of the first recorded sheet.
    ''' </summary>
    Private cellule As String = String.Empty
    ''' <summary>
    ''' Evaluation text from the same call. Test accepts it only when it equals 31.25 written with
    ''' the initial culture's decimal separator.
    ''' </summary>
    Private formule As String = String.Empty

#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid   'IAssignedUnit 
        Get
        End Get
    End Property

    ' Chemin de dossier de l'exercice
    Protected Shadows Property Paths() As Paths
        Get
            ' Paths is shadowed here onto the inherited pioPaths field, so reading or assigning
            ' this property reads or writes that same field.
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' When the application check fails, its ReadyState is returned untouched. In that case common
    ''' tasks, the user-parameter save and the base PreInit are all skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState 'IExpert AssignedUnitModel

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Validation des composants
            Dim Ret As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Ret
            End If

            ' Tâches communes de la pre-initialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)

            ' Sauvegarde des parametres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as it is, so its message and number are
            ' kept. Any other exception is wrapped below with the phase's error number. The same
            ' pattern closes every lifecycle method.
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after validation, common tasks and the user-parameter save have all
        ' succeeded.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState 'IExpert AssignedUnitModel
        Dim LFi As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copie des fichiers nécessaires au DossierBase
            Dim fi As FolderInfos = New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}

            ' Ajout des fichiers de l'exo
            LFi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only this one file pair is copied into Paths(Resources). The workbook opened below
            ' is the copied destination name, not the source file.
            fi.FileInfosList.Add(LFi)

            ' Copie effective
            FileSystem.FileCopy(fi)

            ' Ouverture du fichier de reference
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Activation du fichier à traiter
            workBook.Activate()

            ' Passe la fenetre du document en plein ecran
            If workBook IsNot Nothing Then
                ' Maximizes the active Excel window, which at this point holds the workbook just
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tâches finales de l'initialisation commune
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_Init_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Clears the local reference whether the copy and open succeeded or threw.
            LFi = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Déplacé à la fin, car l'instance excel n'existe pas avant l'init commune
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState 'IExpert AssignedUnitModel
        ' InitComplete works on whatever workbook is active, so it relies on Init having activated
        ' the copied exercise file.
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Ouverture du fichier de reference
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Création du tableau comment
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            ' TestPassed : True
            ' TestPassed : False (aucune erreur)
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' Création des tableaux cellules selectionnées
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H1"))
            ' TestPassed : True
            ' TestPassed : False (aucune erreur)
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            ' Création des tableaux des valeurs saisies 
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' Sheets is 1-based while SheetsNames is a 0-based list. SheetsNames(0) therefore
            ' holds the first sheet's name, which Test uses to build the expected address.
            For i1 As Integer = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(i1), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Pour la feuille en cours
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = CType(workBook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' The values of J5, J8 and J9 on the first worksheet become the reference values. Each
            ' cell value is converted to Double as it is added, so an empty cell gives 0. Text
            ' that does not form a number throws and is reported as an InitComplete error.
            With workbookManager.CellsReferenceValue
                .Add(New KeyValuePair(Of String, Double)("J5", sheet.Range("J5", System.Reflection.Missing.Value).Value(System.Reflection.Missing.Value)))
                .Add(New KeyValuePair(Of String, Double)("J8", sheet.Range("J8", System.Reflection.Missing.Value).Value(System.Reflection.Missing.Value)))
                .Add(New KeyValuePair(Of String, Double)("J9", sheet.Range("J9", System.Reflection.Missing.Value).Value(System.Reflection.Missing.Value)))
            End With

            ' Mise à jour du classeur de référence
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState 'IExpert AssignedUnitModel
        ' A new dialog helper is created on each call. It reads and closes the evaluation window
        ' before any workbook check runs.
        Dim dialogue As New Tools.AccessibleDialog(pioResources)

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim customMessage As MessageBoxContent = New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Recuperation des valeurs des formules saisies
            evaluationVisible = dialogue.GetEvaluateFormulaInfo(cellule, formule)

            ' The dialog is closed only when GetEvaluateFormulaInfo reported it visible. The flag
            ' is kept for Test, which scores 0 when it is False.
            If evaluationVisible Then
                dialogue.CloseEvaluateBdd()
            End If

            ' Traitements Communs
            Dim Ret As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Mise en avant du programme
            My.Component.ApplicationManager.Activate()

            ' Test si le document est en frappe directe
            Ret = My.Component.PreTest.IsInEditMode(Resources)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Récupère le fichier à capturer
            Ret = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Pour la feuille en cours
            With CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
                ' Each reference cell must still contain a formula and also hold the value
                ' recorded in InitComplete. For example, if J5 held 12 at InitComplete and now
                ' holds the typed constant 12, HasFormula is False. OrElse then returns Ko without
                ' reading the value.
                For Each kvp As KeyValuePair(Of String, Double) In workbookManager.CellsReferenceValue
                    If Not .Range(kvp.Key, System.Reflection.Missing.Value).HasFormula OrElse .Range(kvp.Key, System.Reflection.Missing.Value).Value(System.Reflection.Missing.Value) <> kvp.Value Then
                        customMessage.Message = Resources.GetStringValue("General_Message_D")
                        customMessage.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        customMessage.Buttons = Windows.Forms.MessageBoxButtons.OK
                        customMessage.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                        ' Ko carrying the warning box content; the remaining checks are not run.
                        Ret = New ReadyState(ReadyState.EnuReadyState.Ko, customMessage)
                        Return Ret
                    End If
                Next kvp
            End With

            ' Test si le document est masqué    
            Ret = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' From here, each check returns the first non-Ok ReadyState it meets. The order of
            ' these checks therefore decides which message the user sees when several things are
            ' wrong.
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Test si le document est actif
            Ret = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Teste si le nombre de feuilles est conserve
            Ret = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Teste si les noms des feuilles sont conserves
            Ret = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Test si le texte du commentaire est conserve 
            Ret = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

            ' Teste si les cellules ont ete modifiees
            Ret = My.Component.PreTest.HasModifiedCells(Resources, workBook.Sheets(1), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ret
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        Finally
            dialogue = Nothing
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest runs only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces whatever result the caller passed with a new one, then writes the verdict into
    ''' Score and Message. Every path that does not throw returns Ok, so the outcome is carried by
    ''' Score (0 or 100), not by the ReadyState. Unlike the other phases, this method never calls
    ''' the base method.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState 'IExpert AssignedUnitModel
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' HtmlResponse test avant l'evaluation
            If Not evaluationVisible Then
                ' No evaluation was seen in PreTest, so the captured address and text are not
                ' examined.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The address must match exactly, quotes and dollar signs included. With a first sheet
            ' named Data, the expected text is 'Data'!$J$9; a relative J9 or a cell on another
            ' sheet fails.
            If cellule <> "'" & workbookManager.SheetsNames(0) & "'" & "!$J$9" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Builds a culture from the recorded initial LCID, honouring user overrides, to get
            ' the decimal separator that the evaluation text uses.
            Dim formatSC As CultureInfo = New CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)
            ' The expected text is 31.25 with its dot replaced by that separator. Under a culture
            ' whose separator is a comma, the comparison is against 31,25; under a dot culture,
            ' 31.25 is compared unchanged.
            If formule <> "31.25".Replace(".", formatSC.NumberFormat.NumberDecimalSeparator) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Modifiez ici la réponse en cas de succès du test
            result.Score = 100
            ' Full score is reached only after the visibility, address and evaluation-text checks
            ' all pass.
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_Test_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally

        End Try

        ' Only the success path logs Ok; each early return above logs the resource key of the
        ' message it chose.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState 'IExpert AssignedUnitModel
        Dim dialogue As New Tools.AccessibleDialog(pioResources)

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Fermé la base de donnée Evaluate Formula
            dialogue.CloseEvaluateBdd()

            ' Tâches communes du testComplete
            Dim Ret As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks return None, all files in the working and template folders are
            ' closed and None is passed back. If closing those files fails, that failure is
            ' returned instead.
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If Ret.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim RetAux As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If RetAux.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return RetAux
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ret
            End If

            ' Il faut eviter de fermer les fichiers de frappe directe
            Ret = My.Component.PreTest.IsInEditMode(Resources)
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ret
            End If

            ' Fermeture du fichier de reference sans sauvegarder
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture des classeurs annexes
            Ret = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' A failure closing the other workbooks returns before the user parameters saved in
            ' PreInit are restored.
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ret
            End If

            ' Remise des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture de tous les fichiers Jalralor
            Ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A failure here returns after the user parameters have already been restored, and
            ' workbookManager is still kept.
            If Ret.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return Ret
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Message d'erreur deja cree a partir d'une BaseException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim myException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8508_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        dialogue = Nothing
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is reached only after every close and the restore above have
        ' succeeded.
        Return MyBase.TestComplete()
    End Function

End Class
