' Runs one graded Excel exercise through the plugin's lifecycle: the learner's workbook is checked
' and set up, their formula in K5 is graded, and Excel is restored afterwards. PreInit saves the
' user's Excel settings into userParameters, and TestComplete restores them. Init copies the
' source workbook into the working folder and opens the copy. InitComplete adds comments and
' selections to that copy, then records its sheet count and sheet names in workbookManager.
' PreTest compares the open workbook against that record before Test scores K5, so the phases must
' run in that order.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>Classe de l'Unité Affectée 4x6212</summary>
Friend Class AU4x6212
    Inherits AssignedUnitModel

#Region " Attributs et Propriétés "

    ''' <summary>
    ''' userParameters : Tableau contenant les paramètres d'options de l'application
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' classe de gestion des feuilles, des cellules d'un workbook excel.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

    ''' <summary>
    ''' Eléments identifiant l'unité affectée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim returnValue As System.Guid
            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Objet gérant l'ensemble des variables relatives aux Chemins de l'application Excel.
    ''' </summary> 
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes pioPaths, a field this class does not declare. Shadows hides the
            ' base member, so only code that sees the object as AU4x6212 reaches this property.
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Iconic "

#Region " Prerequisites "

    ''' <summary>
    ''' Vérifie que les pré-requis sont corrects
    ''' </summary>
    ''' <returns>Etat du prérequis </returns>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path below calls FinTrace with the same method name before it returns or
        ' throws, so the start and end traces always come in pairs.
        DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim objReadyState As ReadyState
#If Not DEBUG Then
            ' Only non-DEBUG builds run this application check, so in DEBUG builds PreInit never
            ' returns early here.
            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If
#End If

            ' Mise à jour embarquée
            Dim processName As String = Resources.ApplicationProcessName
#If Not Debug Then 
            ' objAu101 is declared here and passed as Nothing. The call also receives the process
            ' name read from Resources just above.
            Dim objAu101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, objAu101)
#End If

            ' Sauvegarde des paramètres utilisateurs de l'application
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWindowsApplication As WindowsApplicationException
            ' Exceptions already of type WindowsApplicationException are rethrown unchanged, so an
            ' error number set deeper in the call keeps its value.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped, given this class's PreInit error number and traced
            ' before it is thrown. The original exception stays as the inner exception.
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_PreInit_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindowsApplication
        End Try

        ' Reaching this point means userParameters holds the snapshot that TestComplete later
        ' restores. The base PreInit runs only after every local step has succeeded.
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Initialisation "

    ''' <summary>
    ''' Initialisation
    ''' </summary>
    ''' <returns>Etat du Initialisation</returns>
    Public Overrides Function Init() As ReadyState
        ' These locals are cleared in Finally whether Init succeeds or throws.
        Dim objoWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' One copy job is built: the source folder comes from Paths, and the destination is
            ' the working folder for these resources.
            folderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The destination name "File_DestinationName_1" is the same key that PreTest and
            ' IsWorkBookHide use to find the learner's copy, so renaming it here breaks those
            ' checks.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before the Open call, because the workbook opened next is the
            ' copy in the working folder, not the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            'ouvrir le classeur d'origine
            objoWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the copy makes it the ActiveWorkbook, which InitComplete and Test read
            ' directly.
            objoWorkBook.Activate()

            If objoWorkBook IsNot Nothing Then
                ' Maximizes whichever window is active, which after Activate is the learner's
                ' copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs last, after the workbook is open, and is given the working folder.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch exWindowsApplication As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_Init_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "Init")
            Throw exWindowsApplication
        Finally
            ' Only the local references are cleared here; the workbook stays open in Excel.
            objoWorkBook = Nothing
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' InitComplete : ajout de commentaire dans les cellules. sauvegarde
    ''' </summary>
    ''' <returns>Etat du test</returns>
    Public Overrides Function InitComplete() As ReadyState
        ' The workbook is taken from ActiveWorkbook, so this method relies on Init having opened
        ' and activated the working copy.
        Dim objoWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim intIndex As Integer
            objoWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            With workbookManager
                'Sert à référencer quel classeur il va utiliser, !! impératif !!
                With .CommentCells
                    ' Each pair is (sheet index, cell address): sheet 1 gets comments at E12 and
                    ' L11, and sheets 2 to 4 each get one at D11. The workbook needs at least four
                    ' sheets. PreTest's IsCommentOK reads the same CommentCells collection.
                    .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                    .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                    .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                    .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                    .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
                End With

                ' The comments are created in the workbook only after CommentCells is filled, from
                ' the same collection that PreTest checks later.
                My.Component.InitComplete.CreateComment(Resources, objoWorkBook, .CommentCells)

                With .ActiveCells
                    ' Selections are listed from sheet 4 down to sheet 1, with sheet 1 getting the
                    ' range H12:I12.
                    .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(1, "H12:I12"))
                End With

                ' Applies the selections listed just above to the workbook.
                My.Component.InitComplete.ActiveCell(Resources, objoWorkBook, .ActiveCells)
                ' This count and the name list below are a snapshot of the workbook as set up.
                ' PreTest's IsSheetNumberOK and IsSheetsNameOK compare the learner's workbook
                ' against them.
                .SheetsCount = objoWorkBook.Sheets.Count

                ' Permet de remplir la collection avec le nomde chaque feuille du classeur
                For intIndex = 1 To objoWorkBook.Sheets.Count
                    ' Excel sheet indexes start at 1, so the loop runs from 1 to Count inclusive.
                    ' Each sheet is cast to Worksheet to read its name.
                    .SheetsNames.Add(CType(objoWorkBook.Sheets(intIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next
            End With

            ' Saving keeps the added comments and selections in the working copy on disk, so a
            ' later reopen through GetWorkBook in PreTest sees them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exWindowsApplication As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_InitComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindowsApplication
        Finally
            objoWorkBook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " Operative phase "

#Region " PreTest "

    ''' <summary>
    ''' Appel les fonctions de prétest qui vérifient si la réponse de l'apprenant est correcte
    ''' </summary>
    ''' <returns>Etat du PreTest (ReadyState.EnuReadyState.Ok ou autre)</returns>
    Public Overrides Function PreTest() As ReadyState
        ' The checks below run in a fixed order, and the first one not returning Ok is handed back
        ' to the caller with its own state and message. Only when every check passes does the base
        ' PreTest run.
        Dim objReadyState As ReadyState
        Dim objoWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objoSheet As Microsoft.Office.Interop.Excel.Worksheet

        DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérifier que le fichier est exite et que le document en cours est le fichier des ressources de l'app
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' This is the first check and runs before Excel is activated.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Excel is brought forward before the edit-mode check and the workbook lookup that
            ' follow.
            My.Component.ApplicationManager.Activate()

            'pour vérifier si le document en cours n'est pas en mode édition
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'ouvrir le classeur d'origine
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objoWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' objoWorkBook starts as Nothing and is assigned only through this call. Every later
            ' check that reads the workbook depends on it being filled here.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la vérification si le fichier d'origine de l'apprenant n'est pas en masquage
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The hide check finds the workbook by its file name from resources, not through
            ' objoWorkBook.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la vérification si le document ouvert est bien le fichier de l'apprenant
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objoWorkBook)
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'pour vérifier si le nombre de feuille dans le tableur est correct
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objoWorkBook, workbookManager.SheetsCount)
            ' Compared with the SheetsCount that InitComplete recorded. If InitComplete did not
            ' run, this is compared against whatever workbookManager held at creation.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'pour vérifier si les noms de feuille dans le tableur sont correctes
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objoWorkBook, workbookManager.SheetsNames)
            ' Compared with the names InitComplete collected, in sheet order.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la feuille qui contienne le tableau
            objReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(objoWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' Sheet 1 holds the table being graded, so it must be the active sheet.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la vérification si les cellules ci-dessus contiennent un commentaire qui correspondent à celle-ci
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objoWorkBook, workbookManager.CommentCells)
            ' Checks the same (sheet, cell) pairs for which InitComplete created comments.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la vérification si les cellules ci-dessus ne sont pas vides
            objReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(objoWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"K5"})
            ' An empty K5 is reported before the formula check, so a blank cell gets that message
            ' rather than the missing-formula one.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '-- contenir une formule
            objoSheet = CType(objoWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' HasFormula comes back as Object and is converted with Convert.ToBoolean. A constant
            ' typed into K5 fails here with the General_Message_D warning.
            If Not (Convert.ToBoolean(objoSheet.Range("K5").HasFormula)) Then
                Dim objMessage As New MessageBoxContent()
                With objMessage
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                    .Message = Me.Resources.GetStringValue("General_Message_D")
                End With

                FinTrace(Me.GetType.ToString, "PreTest")
                ' No helper is used for this check; a Ko state carrying the message built above is
                ' returned directly.
                Return New ReadyState(ReadyState.EnuReadyState.Ko, objMessage)
            End If

            'la vérification si les cellules ci-dessus sont bien saisis avec des chiffres décimales
            objReadyState = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(objoWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"K5"}, "Double", False)
            ' K5's value must be of type Double; the False argument is passed through to
            ' TypeCellsOk unchanged.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'la vérification si les cellules ci-dessus ne saisi pas contienent 0
            objReadyState = My.Component.PreTest.ValueZeroInCells(Me.Resources, CType(objoWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"L5:L11"})
            ' The range L5:L11 is passed as a single address string for the zero-value check.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch exWindowsApplication As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_PreTest_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindowsApplication
        Finally
            objoWorkBook = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "PreTest")
        ' PreTest returns the base result only after every check has returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Effectue le test
    ''' </summary>
    '''<param name="result">Objet renvoyé à l'appelant par la classe du MP selon l'évènement demandé</param>
    ''' <returns>Etat du Test (ReadyState.EnuReadyState.Ok ou autre)</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim objoWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objoSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objoRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim strRange As String = ""

        ' result is replaced before the Try, so the caller always gets a fresh Result object. The
        ' ActiveWorkbook lookup just below is also outside the Try, so an error there is not
        ' wrapped with the Test error number.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        'nommer l'instance du classeur
        objoWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Grades sheet 1, the same sheet that PreTest required to be active.
            objoSheet = objoWorkBook.Sheets(1)

            'récupération de la cellule K5
            objoRange = objoSheet.Range("K5")
            'recupération du texte de la formule de la cellule K5
            strRange = objoRange.Formula.ToString

            ' The match is case-sensitive and accepts only J5 times I12 with any mix of "$"
            ' anchors. For example, "=J5*I12" and "=$J$5*$I$12" pass, while "=I12*J5" and
            ' "=J5*I12+0" get response B.
            If Not System.Text.RegularExpressions.Regex.IsMatch(strRange, "^=\$?J\$?5\*\$?I\$?12$") Then
                'Réponse B
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The branches are tested in order, and each exact substring selects one response.
            ' "$I12" matches only when the column alone is anchored, because "$I$12" does not
            ' contain it. "*I$12" matches only when the row alone is anchored. A formula with no
            ' "$I$12" at all, such as "=J5*I12", gets A. Anything left other than exactly
            ' "=J5*$I$12", such as "=$J5*$I$12", gets B.
            If strRange.IndexOf("$I12") > -1 Then
                'réponse C, point d'exclamation s'il y a $I12
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf strRange.IndexOf("*I$12") > -1 Then
                'réponse D, point d'exclamation s'il y a I$12
                result.Score = 0
                ' Reached for formulas such as "=J5*I$12", where the row of I12 is anchored but
                ' not the column.
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf strRange.IndexOf("$I$12") = -1 Then
                'Réponse A
                result.Score = 0
                ' Reached only when I12 has no "$" at all; the earlier regex already ensured the
                ' formula otherwise has the right shape.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            ElseIf strRange <> "=J5*$I$12" Then
                'réponse B, mauvais colonne
                result.Score = 0
                ' Here I12 is written exactly as "$I$12", but J5 carries at least one "$", for
                ' example "=J$5*$I$12".
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Parfait
            result.Score = 100
            ' Only the exact text "=J5*$I$12" reaches this point and scores 100.
            result.Message = Me.Resources.HtmlWellDone

        Catch exWindowsApplication As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_Test_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "Test")
            Throw exWindowsApplication
        Finally
            objoWorkBook = Nothing
            objoSheet = Nothing
            objoRange = Nothing
        End Try

        ' The success trace carries "Ok", matching the response keys traced on the other exits.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Ferme le fichier travaillé si besoin et rétablit les paramètres utilisateur d'origine
    ''' </summary>
    ''' <returns>Etat du TestComplete</returns>
    Public Overrides Function TestComplete() As ReadyState
        Dim objReadyState As ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' CommonTasks decides whether the closing steps below run at all.
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    ' A None result first closes all files in the working and template folders. If
                    ' that closing fails, its own state is returned. Otherwise the original None
                    ' state from CommonTasks is returned.
                    Dim objCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")

                        Return objCloseReadyState
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Tester si nous sommes en mode Edition du fichier de travail
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Nothing is closed while a cell is still being edited; the edit-mode state is
            ' returned instead.
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' The result of this call is not checked, and the method goes straight on to closing
            ' the other files.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'fermer tout autre document créé par le code sans demander de sauvegarde
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreUserParameters, so the user's settings stay as
            ' the exercise left them.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Rétablissement des paramètres Windows / utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'pour fermer les fichiers gérer par l'exercice dans le dossier temp et la template
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This runs after the settings are restored, so a failure here still leaves the user's
            ' settings in place.
            If Not objReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch exWindowsApplication As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU4x6212_TestComplete_Error
            Trace.TraceError("Error : " & exWindowsApplication.ToString())

            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindowsApplication
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only after every closing step has returned Ok and workbookManager has been
        ' released.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#End Region

    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Only the first member has an explicit value, and each later member counts up by one:
        ''' Init_Error is 12360384, and so on up to TestComplete_Error at 12360388. Each phase's
        ''' catch block uses its own member as the ErrorNumber.
        ''' </summary>
        AU4x6212_PreInit_Error = 12360383
        AU4x6212_Init_Error
        AU4x6212_InitComplete_Error
        AU4x6212_PreTest_Error
        AU4x6212_Test_Error
        AU4x6212_TestComplete_Error
    End Enum

End Class
