Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common

''' <summary>
''' This class grades one exercise. The learner must define the name in rangeName over C4:C18 of
''' the first sheet and enter a MIN formula over that name in C19. The host calls PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete in that order.
''' </summary>
Friend Class AU4x8307
    Inherits AssignedUnitModel

#Region "Constantes et variables privée"

    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' This is created with the instance, filled in InitComplete, read in PreTest and released
    ''' in TestComplete.
    ''' </summary>
    Private workbookManager As AssignedUnits.Tools.WorkbookManager = New AssignedUnits.Tools.WorkbookManager
    ''' <summary>
    ''' This name is compared ignoring case in HasCorrectRangeName and is searched for in
    ''' lowercase inside the C19 formula.
    ''' </summary>
    Const rangeName As String = "Marketing"

#End Region

#Region "Constantes et variables partagées"

    'Code des numéros d'erreur de la classe
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase wraps unexpected exceptions with its own number. A
        ''' WindowsApplicationException is rethrown unchanged, so it keeps the number it already
        ''' had.
        ''' </summary>
        AU4x8307_PreInit_Error = 64509992
        AU4x8307_Init_Error = 64509993
        AU4x8307_InitComplete_Error = 64509994
        AU4x8307_PreTest_Error = 64509995
        AU4x8307_Test_Error = 64509996
        AU4x8307_TestComplete_Error = 64509997
        AU4x8307_HasCorrectRangeName_Error = 64509998
    End Enum


#End Region

#Region "Proprietes partagee"

    'Identifiant (Guid) unique et immuable qui reference le point. Cette valeur est stockee en mediatheque.
    Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Cette propriété est à utiliser dans les assignedunits qui nécessitent l'utilisation des sous répertoires storage standard JalralorAssignedUnit\Excel\nom_unité_applicative et responses
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Procedures et fonctions partagees"

#Region "Surcharge des Methodes"

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        'IsValidApplication vérifie que le poste supporte l'unité et qu'une suite Office compatible est installée 
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            ' If the workstation or Office suite is not valid, this state goes back to the
            ' caller before the common tasks run. userParameters then stays unset.
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            Dim strApplicationProcessName = Resources.ApplicationProcessName 'Récuppère le nom du processus du logiciel office utilisé
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, oAU101)
            ' These settings are restored by RestoreUserParameters in TestComplete, so PreInit
            ' must have succeeded for that restore to have values.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw with no argument keeps the original stack trace and error number.
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_PreInit_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos
        Try
            ' The learner works on a copy in the working folder. Init, PreTest and Test all
            ' locate that copy through File_DestinationName_1.
            Dim oFolderInfos As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Lancement de la copie
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)
            Dim oWb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1"))) ' Ouverture du fichier de travail
            oWb.Activate()
            If oWb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_Init_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx

        Finally
            oFileInfos = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oAppWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' This relies on the workbook opened in Init still being the active one.
            oAppWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Uniquement si vous avez besoin de créer un commentaire sur certaine cells
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, oAppWb, workbookManager.CommentCells)

            'Uniquement si vous avez besoin de vérifier si des parametres d'affichage de classeur doivent êtres changés
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, oAppWb, workbookManager.ActiveCells)

            'Récupération du nombre de feuille ainsi que leurs noms
            workbookManager.SheetsCount = oAppWb.Sheets.Count
            For intSheetIndex As Integer = 1 To oAppWb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(oAppWb.Sheets(intSheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' The workbook is saved so the added comment and active cell are stored in the
            ' working file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_InitComplete_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx

        Finally
            oAppWb = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oAppWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Active office
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Activer la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            'Vérifier si Excel est en mode modification
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier si le classeur existe et le récupérer sinon le créer
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oAppWb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier si la fenêtre du classeur n'est pas caché
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Vérifier si la fenetre du classeur est active
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oAppWb)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifier si le nombre de feuille dans le classeur est correcte. (Nombre de feuille avant traitement de l'utilisateur)
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oAppWb, workbookManager.SheetsCount)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verifie que le nom des feuilles dans le classeur est correcte. (Nom impossible à modifier par l'utilisateur)
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oAppWb, workbookManager.SheetsNames)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Cellules pour lesquelles l'exercice bloque l'édition
            oReadyState = My.Component.PreTest.IsValidCell(Resources, CType(oAppWb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"C4:C18"})
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Uniquement si vous avez besoin que les commentaires restent prsent'
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oAppWb, workbookManager.CommentCells)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If



        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_PreTest_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oEx

        Finally
            oAppWb = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oAppWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oAppWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oAppRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim strFormula As String
        Dim oCommon As New AssignedUnits.Tools.Common
        Dim strMinFunction As String = String.Empty

        ' A wrong answer is a normal outcome. Each failed check sets score 0 and a message,
        ' then returns RS_Ok, and only an exception signals a fault.
        result = New Result()
        oAppWb = My.Component.ApplicationManager.Application.ActiveWorkbook

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The first sheet by index is the one checked, matching the sheet passed to
            ' IsValidCell in PreTest.
            oAppWs = oAppWb.Sheets(1)

            'Verifie que le calssuer contient la plage Nom modifiée
            If Not HasCorrectRangeName(oAppWb) Then
                ' The checks run from the broadest fault to the narrowest, so the learner gets
                ' the most specific message. A missing name gives SRF, then a wrong reference
                ' B, no formula C, a formula without the name D, no MIN function E, the name
                ' not alone inside MIN F, and anything else G.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la plage Nom réfère la bonne plage dans le bon classeur
            Dim strRangeNameRef As String = "='" & oAppWs.Name & "'" & "!$C$4:$C$18"
            ' The name's reference must equal this text character for character, the $ signs
            ' included, with or without the quotes Excel leaves out for a plain sheet name. With a
            ' first sheet called Ventes the expected value is ='Ventes'!$C$4:$C$18 or
            ' =Ventes!$C$4:$C$18. A relative reference or a range on another sheet gets
            ' Html_Response_B. The lookup by rangeName only runs after HasCorrectRangeName has
            ' found a name matching it regardless of case.
            If oAppWb.Names.Item(rangeName).RefersTo.ToString <> strRangeNameRef AndAlso oAppWb.Names.Item(rangeName).RefersTo.ToString <> "=" & oAppWs.Name & "!$C$4:$C$18" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            oAppRange = oAppWs.Range("C19")
            ' The formula is read and lowercased before HasFormula is checked, so every later
            ' text comparison ignores case. A constant in C19 still yields text here, but the
            ' HasFormula check rejects it.
            strFormula = oCommon.SimplifiedSigns(oAppRange.Formula.ToString).ToLower 'on supprime les formats devises, pourcentage, floats pour pouvoir comparer la formule

            'Vérifie qu'une formule a été saisie dans la cellule
            If Not CBool(oAppRange.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la formule contient un nom de plage qu'importe la position ainsi que la fonction
            If strFormula.IndexOf(rangeName.ToLower) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'récupération du nom de la fonction en fonction du language utilisé
            strMinFunction = AssignedUnits.Tools.ResourceManager.GetMinFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower
            ' This is a plain substring search. Any formula containing the function name
            ' passes this step, and the exact form is checked below.
            If strFormula.IndexOf(strMinFunction) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie que la fonction contien une plage individuelle
            Dim strFormulaToFind As String = strMinFunction & "(" & rangeName.ToLower & ")"

            ' With the function name min this searches for min(marketing). The name must be
            ' the only argument, with no spaces, which the earlier substring checks do not
            ' ensure.
            If strFormula.Contains(strFormulaToFind) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'S'il y a erreur dans la formule ou si la formule ne correspond pas exactement à l'un de ceux ci
            If oCommon.IsXLCVErr(oAppRange) OrElse strFormula <> "=" & strFormulaToFind Then
                ' This last check requires the whole simplified formula to be exactly "="
                ' followed by strFormulaToFind. With the function name min, only
                ' =min(marketing) passes. A formula such as =min(marketing)+0 passes the
                ' Contains check above but fails here, as does any formula whose cell shows an
                ' error value.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'S'il a répondu correctement
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_Test_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oEx

        Finally
            ' Only the local references are cleared here. The workbook stays open for
            ' TestComplete.
            oAppWb = Nothing
            oAppWs = Nothing
            oAppRange = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            'Si TestComplete a déjà été passé précédemment (si cancel ou fermeture Prematurée du point puis réactivation)
            'Il faudra peut-etre lors du testcomplete passer plusieurs fois sur les differentes fonctions d'aide suivantes : 
            '*Actions Communes Testcomplete : CommonTasks On y intègre le fait d'activer la fenêtre du logiciel office correspondant à l'unité, de mettre un focus sur l'application cible
            '*Le Fichier Testcomplete : WorkingFileTasks
            '*La fenêtre cible TargetFormTasks
            'Ces 3 fonctions d'aides sont là pour verifier que tout a été soigneusement fermé avant de relancer le test complete
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the state is RS_BeforeTestComplete, files in the working and template
                ' folders are closed first. If that closing fails, its own state is returned
                ' instead of the original one.
                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReturn As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReturn.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReturn
                    End If
                End If

                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Vérifier si Excel est en mode modification
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'On ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'On ferme tous les classeurs ouvert
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Remise à jour de la valeur de démarrer le classeur excel spécifiquement sur OFF
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'On ferme tous les fichiers, ouvert sous excel et placés sous les répertoires TNT, Response et Sources
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_TestComplete_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region


#Region "Methodes Privée"


#Region "Méthodes de vérifications partagées du Test()"
    ''' <summary>
    ''' Returns True only if a name in the workbook equals rangeName ignoring case. An empty
    ''' Names collection gives False. Names is 1-based, hence the loop from 1 to Count. A name
    ''' scoped to one sheet carries the sheet prefix in Name, so only a workbook-level name
    ''' matches.
    ''' </summary>
    Private Function HasCorrectRangeName(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectRangeName")
        Try

            For intRangeNameIndex As Integer = 1 To workbook.Names.Count
                If workbook.Names.Item(intRangeNameIndex).Name.ToLower = rangeName.ToLower Then
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName", "True")
                    Return True
                End If
            Next

        Catch oWinAppEx As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName")
            Throw

        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectRangeName du point : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8307_HasCorrectRangeName_Error
            'trace de l'erreur interceptée
            Trace.TraceError("Error : " & oEx.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName")
            Throw oEx
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName", "False")
        Return False
    End Function

#End Region

#End Region

#End Region

End Class
