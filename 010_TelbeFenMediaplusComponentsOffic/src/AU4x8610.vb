Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8610
    Inherits AssignedUnitModel

#Region " Basic Properties "

#Region " Fields "
    ''' <summary>
    ''' Filled in PreInit and given back in TestComplete once the files are closed.
    ''' </summary>
    Private savedParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete and read by PreTest and Test. It is set to Nothing once
    ''' TestComplete has got through.
    ''' </summary>
    Private bookManager As New WorkbookManager

    ''' <summary>Identitifant unique</summary>
    ''' <remarks>
    ''' <para>[FOR] Creer un nouvel ID : Scénario Direct (shif+guid)</para>
    ''' <para>[HSP] saisir le GUID de formation </para>
    ''' <para>[SP]  saisir le GUID de l'exercice</para>
    ''' <para>[SRF] saisir le GUID de l'unité assignée de formation</para>
    ''' </remarks>
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Définition de la classe qui gère les chemins d'accès</summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' One ErrorNumber per phase, set on the WindowsApplicationException that wraps any
    ''' unexpected failure in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8610_PreInit_Error = 64510517        'Une erreur est survenue durant la phase de pré - initialisation de la classe : 
        AU4x8610_Init_Error = 64510519           'Une erreur est survenue durant la phase d'initialisation de la classe : 
        AU4x8610_InitComplete_Error = 64510521   'Une erreur est survenue durant la phase d'initialisation de la classe : 
        AU4x8610_PreTest_Error = 64510522        'Une erreur est survenue durant la phase de pré-test de la classe : 
        AU4x8610_Test_Error = 64510524           'Une erreur est survenue durant la phase du test de la classe : 
        AU4x8610_TestComplete_Error = 64510525   'Une erreur est survenue durant la phase du testcomplete de la classe : 
    End Enum

#End Region

#End Region

#Region " Inherits Methods "

    ''' <summary>
    ''' D'autres étapes de préinitialisation
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Vérifie que l'environnement est valide
            Dim returnValue = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' When the environment is not valid, nothing is saved and the base PreInit is not
            ' called.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return returnValue
            End If
            ' Récupération du nom de l'exécutable de l'application
            Dim processName = MyBase.Resources.ApplicationProcessName

            Call My.Component.PreInit.CommonTasks(processName, Nothing)

            ' Sauvegarde de paramètres de l'utilisateur
            savedParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException

            ' Rethrown unchanged so the number set where it was raised is kept. Any other
            ' exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newEx

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit runs only after every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' D'autres étapes d'initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As FileInfos

        Try

            ' Création de la structure comprenant tous les fichiers initiaux à copier
            Dim copyInfos As New FolderInfos()
            copyInfos.SourceFolder = Paths.SourceFilePath()
            copyInfos.DestinationFolder = Paths(Resources)
            ' création de la structure d'un fichier à copier
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' Ajout d'un fichier dans la structure
            copyInfos.FileInfosList.Add(fileInfos)
            ' Copie des fichiers initiaux dans le répertoire de travail
            Call FileSystem.FileCopy(copyInfos)

            ' Ouverture du fichier de travail
            Dim xlBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The copy must be made active. InitComplete and Test use ActiveWorkbook rather
            ' than this reference, and the next lines maximise ActiveWindow.
            CType(xlBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            If xlBook IsNot Nothing Then
                ' Réinitialisation des paramètres par défaut
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newEx

        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' initialisation des cellule a verifier :
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim xlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            ' create Workbook Object
            xlBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            '
            ' Comment Cell
            '
            bookManager.CommentCells.Add(New Collections.Generic.KeyValuePair(Of Integer, String)(1, "K79"))
            ' create Comment 
            My.Component.InitComplete.CreateComment(Resources, xlBook, bookManager.CommentCells)

            '
            ' active Cell
            '
            bookManager.ActiveCells.Add(New Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))
            ' select Active Cell 
            My.Component.InitComplete.ActiveCell(Resources, xlBook, bookManager.ActiveCells)

            '
            ' text cells
            '
            xlSheet = xlBook.Sheets(1)
            ' These texts are captured before the save. PreTest compares the current cells
            ' against them to detect edits to F4, I1 and I5.
            With bookManager.CellsReferenceText
                ' Keep F4 as the first entry. Test reads CellsReferenceText(0) as the F4
                ' header text when it checks the field argument.
                .Add(New Collections.Generic.KeyValuePair(Of String, String)("F4", xlSheet.Range("F4").Text.ToString()))
                .Add(New Collections.Generic.KeyValuePair(Of String, String)("I1", xlSheet.Range("I1").Text.ToString()))
                .Add(New Collections.Generic.KeyValuePair(Of String, String)("I5", xlSheet.Range("I5").Text.ToString()))
            End With

            ' Récupération sheets infos
            bookManager.SheetsCount = xlBook.Sheets.Count

            ' Sheet count and names are recorded so that PreTest can reject added, removed or
            ' renamed sheets.
            For i As Integer = 1 To xlBook.Sheets.Count
                bookManager.SheetsNames.Add(CType(xlBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Save document 
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newEx

        Finally
            'Libération des objets
            xlBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' D'autres étapes de pre-test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim xlBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        ' Each check returns the first state that is not ReadyToAction, so the later checks
        ' run only when the earlier ones passed. The sheet, cell and comment checks use the
        ' xlBook filled by GetWorkBook, so that call must stay ahead of them.
        Try
            '
            ' Tasks in Common
            '
            Dim returnValue = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            '                
            ' Tests if is in edit mode
            '
            returnValue = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            ' Récupération du Classeur
            returnValue = My.Component.PreTest.GetWorkBook(MyBase.Resources, xlBook, _
                                                        Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), _
                                                        Paths)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            '
            ' Vérification de la visibilité du classeur
            '
            returnValue = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            '
            ' vérification que le classeur est le fichier actif
            '
            returnValue = My.Component.PreTest.IsWorkBookActive(Resources, xlBook)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            ' Contrôle du nombre de feuille dans le classeur
            returnValue = My.Component.PreTest.IsSheetNumberOK(Resources, xlBook, bookManager.SheetsCount)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            ' Contrôle du nom des feuilles dans le classeur
            returnValue = My.Component.PreTest.IsSheetsNameOK(Resources, xlBook, bookManager.SheetsNames)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

            '
            ' vérifier que les cellule contenant de texte ne sont pas modifiés : 
            '
            returnValue = My.Component.PreTest.HasModifiedCells(MyBase.Resources, CType(xlBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), _
                                                     bookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' Compares sheet 1 against the texts stored in InitComplete, as text values.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If
            '
            ' tests Comment
            '
            returnValue = My.Component.PreTest.IsCommentOK(Me.Resources, xlBook, bookManager.CommentCells)
            ' Checks the comment that InitComplete created on K79.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return returnValue
            End If

        Catch wae As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newEx

        Finally
            'Libération de l'objet
            xlBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test l'unité assignée
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xlRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim FormulaRange As String = String.Empty
        Dim cm As New Tools.Common
        result = New AssignedUnit.Result
        ' Test reads the first sheet of whatever workbook is active. PreTest has already
        ' required the working file to be active. This line is outside the Try, so a failure
        ' here is not wrapped with AU4x8610_Test_Error.
        xlSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            xlRange = xlSheet.Range("I13")
            FormulaRange = CStr(xlRange.Formula).ToString
            'Recuperation de la cellule dont la formule de calcul est à l'intersection de la ligne 13 et de la colonne I
            FormulaRange = cm.SimplifiedSigns(FormulaRange)
            ' Removing "$" makes absolute and mixed references compare the same as relative
            ' ones, so $A$4:$F$20 matches A4:F20. An empty I13 leaves an empty string here and
            ' scores 0.
            FormulaRange = FormulaRange.Replace("$", String.Empty)

            'Si la cellule ne recence aucune fonction
            If FormulaRange = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Suppression des erreurs qui surviennent lors de l'utilisation de la fonction exécutée
            If cm.IsXLCVErr(xlRange) Then
                ' An error value in I13 scores 0 before the function name is even looked for.
                ' An error result therefore hides every later message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The function name is localised, so the search uses the name for the current
            ' thread language.
            Dim FnName As String = Tools.ResourceManager.GetDCountFunction(My.Component.ApplicationManager.GetThreadLanguage)
            'Recherche de la fonction contyenue dans la formule de la cellule
            Dim indexfn As Integer = FormulaRange.IndexOf(FnName)

            'Si la fonction n'a pas été trouvée pas d'erreur mais la fonction n'a pas été réalisée par la fonction
            If indexfn = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si la fonction est presente deux fois dans la formule
            If indexfn <> FormulaRange.LastIndexOf(FnName) Then
                ' The first and last match differ only when the function name occurs at least
                ' twice in the formula.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Recuperation de la formule de la fonction
            Dim indexOfParenthesis As Integer = FormulaRange.IndexOf(")", indexfn) + 1
            ' The call text runs from the function name up to the first ")" after it, so a
            ' nested call ends it early. With no ")" after it, IndexOf gives -1,
            ' the length goes negative and Substring throws. That is caught below and reported
            ' as AU4x8610_Test_Error. The first argument then drops FnName.Length + 1
            ' characters, which are the name and its "(". For a four-letter name,
            ' "XXXX(A4:F20" becomes "A4:F20", which must be exactly A4:F20 or A4:F19.
            Dim fn As String = FormulaRange.Substring(indexfn, indexOfParenthesis - indexfn)
            'Pour connaitre les valeurs de ranges reconnaissance du type ":" entre deux nombres mais qui ne doivent pas se modifier avec aucun ajout numerique
            Dim Args() As String = cm.getArgsFunction(fn, "")
            'Renvoi d'un tableau avec les valeurs de range, la cellule de comptage et la valeur de criteres
            'Si le tableau retourné ne fait pas 3 cases,cela signifie que le paramétrage n'a pas été fait correctement

            Dim strFirstArgument As String = Args(0).Substring(FnName.Length + 1)
            'Si les ranges ne sont pas correctes
            If strFirstArgument <> "A4:F20" And strFirstArgument <> "A4:F19" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Si la cellule de donnees n'est pas la seule des F4,I1 ou I5
            If Args(1) <> String.Empty And Args(1) <> "F4" And _
                Args(1) <> "I1" And Args(1) <> "I5" And _
                Args(1) <> "6" And _
            Args(1).ToLower() <> Convert.ToChar(34) & bookManager.CellsReferenceText(0).Value.ToLower() & Convert.ToChar(34) Then
                ' Reached when the field argument is none of these: empty, F4, I1, I5, the
                ' column number 6, or the F4 text in double quotes. The quoted text is
                ' compared case-insensitively.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The expected criteria text depends on the thread language, like the function
            ' name.
            Dim criteria = Tools.ResourceManager.GetCriteria(My.Component.ApplicationManager.GetThreadLanguage)

            'Utilisation des caracteres casses pour le parametre criteres dans la fonction sur office 2007 entreprise et ultimate en francais uniquement
            If [Environment].Version.Major = 2 AndAlso My.Component.ApplicationManager.GetThreadLanguage = 3 _
                AndAlso My.Component.ApplicationManager.InitialCultureInfo.LCID = 11274 Then
                ' This override applies only when all three conditions hold. It then uses the
                ' criteria string stored under language 0 instead of the thread language.
                criteria = Tools.ResourceManager.GetCriteria(0)
            End If

            'Criteres sur la plage grise reconnaissance du type ":" entre deux nombres mais qui ne doivent pas se modifier avec aucun ajout numerique
            If Args(2) <> criteria & ")" And Args(2) <> "H1:I3)" Then
                ' Args(2) still holds the closing parenthesis, because fn ends at the first
                ' ")". The criteria must be the language's criteria text followed by ")", or
                ' H1:I3 followed by ")".
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'La seule modification autorisee est de remplacer le ":" par des ";" mais ne doit impliquer aucun decalage de plage sinon la fonction
            'ne fonctionnera pas avec les valeurs indiquees dans l'U.A., pas d'ajout d'espace supplementaire ny de cellule ni de colonne.

            If FormulaRange.ToLower <> "=" & fn.ToLower() Then
                ' The whole simplified formula must be "=" followed by the call text, ignoring
                ' case. So anything before or after the call fails here even when every
                ' argument passed, for example "=1+" in front or "*2" after.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are reached only when every check above passed.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newEx

        Finally
            xlSheet = Nothing
            xlRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' D'autres étapes de testComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            ' Tâches communes à toutes les unités assignées
            Dim returnValue = My.Component.TestComplete.CommonTasks(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Even when the common tasks ask for reinitialisation, the files in the
                ' working folders are closed first. A failed close returns its own state
                ' instead of NeedInitialization.
                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Sauvegarde de notre travail avant la fermeture
                    Dim Saved = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Saved.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return Saved
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

            '
            ' Vérification que l'on est en mode édition
            '
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing and restoring happen only when the application is not in edit mode.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture des autres fichiers ouverts autre que les fichiers modèles et objets
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

            ' Restituer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.savedParameters)

            ' Sauvegarde de notre travail avant la fermeture
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after the user parameters are restored. A failure here still returns before
            ' the base TestComplete.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return returnValue
            End If

        Catch wae As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8610_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        bookManager = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
