Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Exercise unit that runs through PreInit, Init, InitComplete, PreTest, Test and TestComplete
''' on one copied practice workbook.
''' </summary>
Friend Class AU4x6617
    Inherits AssignedUnitModel

#Region "Membres prives"

    Private userParameters As Tools.UserParameters
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' One consecutive error number per phase, set as ErrorNumber on exceptions wrapped in that
    ''' phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6617_PreInit_Error = 12360854
        AU4x6617_Init_Error = 12360855
        AU4x6617_InitComplete_Error = 12360856
        AU4x6617_PreTest_Error = 12360857
        AU4x6617_Test_Error = 12360858
        AU4x6617_TestComplete_Error = 12360859
        AU4x6617_RowSorted_Error = 12360860
    End Enum

#End Region

#Region "Proprietes publiques"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    Protected Overloads Property Paths() As Paths
        Get
            ' Throws InvalidCastException if pioPaths holds a value that is not a Paths.
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "Methodes Publique"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim sUpperMenuAppName As String
        Dim au101 As My.Component.PreInit.AU101 = Nothing
        '-- Nouvelle TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '-- Vérification de la version et vérifier si le mode éditeur n'est pas activé
            readyState = My.Component.PreInit.IsValidApplication(Resources)
            If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            sUpperMenuAppName = Resources.ApplicationProcessName

            '-- Fermeture de tous les classeurs qui sont ouvert
            My.Component.PreInit.CommonTasks(sUpperMenuAppName, au101)

            '-- Sauvegarde des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown with its own error number. Any other
            ' exception is wrapped once with this phase's number, and the trace is closed
            ' before each throw.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6617_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try

        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when every check passed and no exception was
        ' raised.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The practice file is copied first and only the copy at the working path is opened, so
    ''' the source file stays unchanged.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fisSource As FileInfos
        Dim fldInfos As FolderInfos
        Dim objWorkBook As Workbook = Nothing

        '-- Nouvelle TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Création de l'instance FolderInfos 
            fldInfos = New FolderInfos()
            ' Renseigne la propriété FolderInfos.SourceFolder
            fldInfos.SourceFolder = Paths.SourceFilePath
            ' Renseigne la propriété FolderInfos.DestinationFolder
            fldInfos.DestinationFolder = Paths(Resources)
            ' Création de l'instance FileInfos
            fisSource = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Ajoute le fichier au dictionnaire
            fldInfos.FileInfosList.Add(fisSource)

            ' Appel de la copie des fichiers
            FileSystem.FileCopy(fldInfos)

            ' Ouverture du classeur
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Active le classeur concerné
            '-- Pour Office 2013
            objWorkBook.Activate()


            ' Changement de la répresentation de la FenetreExcel du classeur en Maximisé
            If objWorkBook IsNot Nothing Then _
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            ' Appel de la tache finale 
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6617_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            ' Clears local references on every exit, including errors.
            objWorkBook = Nothing
            fisSource = Nothing
            fldInfos = Nothing
        End Try

        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Runs on the active workbook, which Init has just opened and activated.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim xlWorkBook As Workbook = Nothing
        '-- Nouvelle TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Try
                xlWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                '-- Création des commentaires
                With workbookManager.CommentCells
                    ' Each integer key is paired with a cell address. The same list is passed
                    ' to IsCommentOK in PreTest, so editing these entries changes what PreTest
                    ' expects.
                    .Add(New KeyValuePair(Of Integer, String)(1, "K79"))
                    .Add(New KeyValuePair(Of Integer, String)(2, "K13"))
                End With
                My.Component.InitComplete.CreateComment(Resources, xlWorkBook, workbookManager.CommentCells)

                '-- Cellules actives
                With workbookManager.ActiveCells
                    .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(1, "A29"))
                End With
                My.Component.InitComplete.ActiveCell(Resources, xlWorkBook, workbookManager.ActiveCells)

                'Initialisation du nombre de feuilles du classeur
                workbookManager.SheetsCount = xlWorkBook.Sheets.Count

                ' Les noms des feuilles sont récupérés dans l'objet contextuel de l'exo
                For nSheets As Integer = 1 To xlWorkBook.Sheets.Count
                    ' The sheet count and names taken here are the baseline for
                    ' IsSheetNumberOK and IsSheetsNameOK. Adding, deleting or renaming a sheet
                    ' makes PreTest fail. A chart sheet would fail this cast and be reported
                    ' as AU4x6617_InitComplete_Error.
                    workbookManager.SheetsNames.Add(CType(xlWorkBook.Sheets.Item(nSheets), _
                                                          Worksheet).Name())
                Next

                ' Saves the active workbook so that the file on disk holds the comments and
                ' cell positions set above.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                myEx.ErrorNumber = enuExceptionNumber.AU4x6617_InitComplete_Error
                Trace.TraceError("Error : " & myEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw myEx
            End Try
        Finally
            xlWorkBook = Nothing
        End Try
        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The checks run in order, and the first non-Ok state is returned without running the
    ''' rest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim xlWorkBook As Workbook = Nothing

        '-- Nouvelle TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Try
                ' Test les taches communes
                readyState = My.Component.PreTest.CommonTasks(Resources)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                ' Active l'application Excel
                My.Component.ApplicationManager.Activate()

                ' Test que l'éditeur de formules n'est pas actif
                readyState = My.Component.PreTest.IsInEditMode(Resources)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Retourne l'objet classeur
                readyState = My.Component.PreTest.GetWorkBook(Resources, xlWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Test que le classeur n'est pas caché
                readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Teste que le classeur est actif
                readyState = My.Component.PreTest.IsWorkBookActive(Resources, xlWorkBook)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Test le nombre de feuilles
                readyState = My.Component.PreTest.IsSheetNumberOK(Resources, xlWorkBook, workbookManager.SheetsCount)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Test le nom des feuilles
                readyState = My.Component.PreTest.IsSheetsNameOK(Resources, xlWorkBook, workbookManager.SheetsNames)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Active le premiere feuille du classeur
                readyState = My.Component.PreTest.IsSheetActive(Resources, CType(xlWorkBook.Sheets.Item(1), Worksheet))
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Test si la premiere feuille est active     
                readyState = My.Component.PreTest.IsSheetActive(Resources, CType(xlWorkBook.Sheets.Item(1), Worksheet))
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

                '-- Test des commentaires
                readyState = My.Component.PreTest.IsCommentOK(Resources, xlWorkBook, workbookManager.CommentCells)
                If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return readyState
                End If

            Catch ex As WindowsApplicationException
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                myEx.ErrorNumber = enuExceptionNumber.AU4x6617_PreTest_Error
                Trace.TraceError("Error : " & myEx.ToString)
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Throw myEx
            End Try
        Finally
            xlWorkBook = Nothing
        End Try

        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades cell I33 of the first sheet: it must hold a single lookup call on H33, over
    ''' A32:E77 or A33:E77, returning column 4, with exact match.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim xlWorkBook As Workbook = Nothing
        Dim xlSheet As Worksheet = Nothing
        Dim sValueFonctionTest As String = String.Empty
        Dim sValueFonction As String = String.Empty
        Dim sResult As String = String.Empty
        Dim nPosition As Integer = 0
        Dim common As New Tools.Common

        ' result is ByRef and replaced on every call. Each normal exit sets both Score and
        ' Message.
        result = New Interfaces.AssignedUnit.Result

        ' This runs before the trace and outside the Try, so an exception here propagates as
        ' is, without an error number. It relies on the active workbook being the working
        ' file, which PreTest checks.
        xlWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        xlSheet = CType(xlWorkBook.Sheets.Item(1), Worksheet)

        ' Nouvelle TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            Try

                ' Test si une formule est en place dans la cellule
                If Convert.ToBoolean(xlSheet.Range("I33").HasFormula) = False Then
                    ' The checks below run in a fixed order, and the first failure decides the
                    ' message. Each failure still returns ReadyState Ok, which means graded,
                    ' not passed.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Test si la cellule contient une erreur autre que #N/A
                If common.IsXLCVErr(xlSheet.Range("I33")) AndAlso Not _
                    common.IsXLCVErr(xlSheet.Range("I33"), _
                        Tools.Common.XLCVErr.ErrNA) Then
                    ' #N/A is let through because a lookup that finds no match returns #N/A,
                    ' so a correct formula can still show it. Any other error value fails with
                    ' B.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                'Supprimer les $ sur la lecture de la formule
                '(En dehors des chaines de caractères)
                sValueFonctionTest = common.SimplifiedSigns(
                    xlSheet.Range("I33").Formula.ToString())
                ' Removing every "$" makes absolute and relative references compare equal. For
                ' example, "$H$33" becomes "H33", so the argument checks below do not have to
                ' care about the reference style.
                sValueFonctionTest = sValueFonctionTest.Replace("$", String.Empty)

                ' Récupération de la formule à tester (Langue tenant en ligne de comptee)
                Dim lookupFunction As String =
                    Tools.ResourceManager.GetVLookupFunction(My.Component.ApplicationManager.GetThreadLanguage)

                ' Récupère l'index de la fonction (Langue tenant en ligne de comptee)
                nPosition = sValueFonctionTest.IndexOf(lookupFunction)

                ' Test la présence de la fonction
                If nPosition = -1 Then
                    ' lookupFunction depends on the thread language. The formula text must
                    ' contain it exactly as returned, otherwise the answer is scored as
                    ' missing the function.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Test si qu'une seule formule est présente dans la cellule
                If nPosition <> sValueFonctionTest.LastIndexOf(lookupFunction) Then
                    ' The first and last index differ when the lookup name appears more than
                    ' once, so a nested or repeated lookup call is rejected with H.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' This searches from nPosition, so the first ")" after the lookup name ends
                ' the slice.
                Dim nEndPosition As Integer = sValueFonctionTest.IndexOf(")", nPosition) + 1
                ' sResult runs from the start of the lookup name to the first ")" after it.
                ' For example, "=VLOOKUP(H33,A32:E77,4,FALSE)" has nPosition 1 and
                ' its first ")" at index 28, so nEndPosition is 29 and sResult is
                ' "VLOOKUP(H33,A32:E77,4,FALSE)". If there is no ")" after the function,
                ' the length is negative. Substring then throws, and
                ' the generic handler reports AU4x6617_Test_Error.
                sResult = sValueFonctionTest.Substring(nPosition, nEndPosition - nPosition)

                'Récupèrer les paramètres de la fonction           
                Dim arrSplit() As String = sResult.Split(Convert.ToChar(common.GetListSeparator))

                ' ******* Teste la 1er valeur de la forule RECHERCHEV *******
                '-- l'appel à la fonction CONCATENER est retirée par consigne STGV4 
                If Not arrSplit(0).Substring(lookupFunction.Length + 1) = "H33" Then
                    ' arrSplit(0) is skipped by the length of lookupFunction plus one
                    ' character (the opening parenthesis) before it is compared with "H33". If
                    ' the formula has no list separator, arrSplit has one element, and
                    ' arrSplit(1) below throws.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                '-- ******* Test la 2ème valeur de la fonction RECHERCHEV *******
                '-- RATIONNEL DE LA DECOUVERTE DU PROBLEME "A32" :
                '-- la référence non absolue "A32" met en erreur l'incrémentation des formules sous EXCEL.
                '-- le résultat de la formule en I33 a montré qu'il s'agissait de A33.
                '-- l'enseignement EXCEL précedent montrant le cas d'usage des références non absolues 
                '-- a donc omis le cas de placement d'une formule sur la 1ère cellule de la zone des données en Feuille CUSTOMERS.
                '-- Il convient donc d'accepter comme valeur de retour les deux bornes suivantes pour cette zone : A32:E77
                '-- et A33:E77 .
                If Not (arrSplit(1) = "A32:E77") And Not (arrSplit(1) = "A33:E77") Then
                    ' After the "$" removal, "$A$32:$E$77" also matches here.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Récupère la valeur de la colonne
                Dim bColumn As Boolean =
                    Convert.ToBoolean(If(arrSplit.Length = 4, arrSplit(2) = "4",
                                         arrSplit(2) = "4)"))
                ' After splitting on the list separator, the last argument keeps the trailing
                ' ")". With four arguments the column sits in arrSplit(2) as "4"; with three
                ' it is "4)". Any other argument count fails here, and fewer than three pieces
                ' throws on the index.
                If bColumn = False Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Récupère la recherche de proximité
                Dim sBooleanFalse As String =
                    Tools.ResourceManager.GetBooleanFalse(
                        My.Component.ApplicationManager.GetThreadLanguage)
                ' OrElse keeps arrSplit(3) from being read when there are only three
                ' arguments. A missing match-type argument therefore fails here. Only the
                ' thread-language FALSE text or 0, each followed by ")", is accepted. With
                ' five or more pieces, arrSplit(3) has no ")" and fails.
                If arrSplit.Length = 3 OrElse (arrSplit(3) <> sBooleanFalse & ")" And _
                                arrSplit(3) <> "0)") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Test si il y a qu'une formule de présente
                If sValueFonctionTest <> "=" & sResult Then
                    ' The whole formula must be exactly "=" plus the lookup call. Anything
                    ' before or after it fails with H, for example "=VLOOKUP(...)+1" or a call
                    ' wrapped in another function.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    '-- Nouvelle TRACE
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Reached only when every check above has passed.
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            Catch ex As WindowsApplicationException
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Throw
            Catch ex As Exception
                Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
                myEx.ErrorNumber = enuExceptionNumber.AU4x6617_Test_Error
                Trace.TraceError("Error : " & myEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Throw myEx
            End Try
        Finally
            xlWorkBook = Nothing
            xlSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The order matters: the working file is closed first, then the other open files, then the
    ''' user settings are restored, and last the folder-wide close runs.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim readyState As AssignedUnit.ReadyState

            ' Test les tâches communes
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Ferme tous les fichiers dans le répertoire Jalralor
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateClosing As AssignedUnit.ReadyState

                    readyStateClosing = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (readyStateClosing.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        '-- Nouvelle TRACE
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateClosing
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Test que l'éditeur de formules n'est pas actif
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Test et fermeture de tous les fichiers ouverts
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '-- restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' fermeture des fichiers ouverts par l'exercice dans un répertoire Jalralor ou son Sous repertoire ainsi que dans Template
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not (readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                '-- Nouvelle TRACE
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6617_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes Prives"

    '-- Fonction qui ne sert plus dans ce point car on ne fait plus de tri. Elle est gardée 
    '-- si un jour on veut trouver une valeur proche, le tri sera nécessaire
    <Obsolete("Fonction qui ne sert plus dans ce point car on ne fait plus de tri. Elle est gardée si un jour on veut trouver une valeur proche, le tri sera nécessaire")> _
    Private Function RowSorted(ByVal oSheet As Worksheet, ByVal bFirstRow As Boolean) As String
        ' Builds one string from columns 1 to 5 of row 33 or row 76, joined with "-". An empty
        ' cell adds an empty piece, so five empty cells give "----".
        Dim oRange As Range = Nothing
        Dim sTmpRange As String = String.Empty
        Dim sRange As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType.ToString, "RowSorted")

        Try

            'Cette donnée est concaténée, elle est utilisée pour 
            'avoir un test de cohérence plus efficace

            For nCpt As Integer = 1 To 5
                ' Récupére la premiere ligne "33"
                If bFirstRow Then
                    oRange = CType(oSheet.Cells(33, nCpt), Range)
                Else ' Récupéré la derniere ligne "76"
                    oRange = CType(oSheet.Cells(76, nCpt), Range)
                End If
                ' Gére les cellules vides
                If oRange.Value() Is Nothing Then
                    sTmpRange = String.Empty
                Else
                    sTmpRange = oRange.Value().ToString
                End If
                ' Formate la données pour qu'elle soit sous la forme suivante :
                ' 4861536C5AD7702C-EAFE75F4156053AC-F152EAFE5AD7702C-p281m1100-1EA20701699959C9
                If nCpt = 1 Then
                    ' The first column has no leading separator, so five cells give four "-".
                    sRange += sTmpRange
                Else
                    sRange += "-" & sTmpRange
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction RowSorted de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x6617_RowSorted_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted")
            Throw myEx
        Finally
            oRange = Nothing
        End Try

        '-- Nouvelle TRACE
        TraceHelp.FinTrace(Me.GetType.ToString, "RowSorted", sRange)

        Return sRange
    End Function

#End Region

End Class
