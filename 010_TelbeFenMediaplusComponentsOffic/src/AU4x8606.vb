Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x8606
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Each phase raises its own number, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8606_PreInit_Error = 64510443
        AU4x8606_Init_Error = 64510445
        AU4x8606_InitComplete_Error = 64510447
        AU4x8606_PreTest_Error = 64510448
        AU4x8606_Test_Error = 64510450
        AU4x8606_TestComplete_Error = 64510451
        AU4x8606_IsCorrectFilter_Error = 64510452
    End Enum

    Private userParameters As Tools.UserParameters
    Private workbookManager As Tools.WorkbookManager

#End Region ' Declarations

    Sub New()
        MyBase.New()
        'Instanciation du workbook manager permettant de conserver les valeurs initiales du document et d'exploitation lors des traitements
        workbookManager = New Tools.WorkbookManager
    End Sub

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' DirectCast raises InvalidCastException if PioPaths holds another Paths type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(PioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            PioPaths = Value
        End Set
    End Property
#Region "PreInit"
    ''' <summary>
    ''' Pré-Initialisation
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim ready As AssignedUnit.ReadyState
            'Vérification de la validité de la version de l'application
            ready = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            Dim applicationProcessName = Me.Resources.ApplicationProcessName

            'Ouvre les unités d'un produit.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is declared only to be passed to CommonTasks and is not read afterwards in
            ' this class.
            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            'Mise en place de la trace au niveau du framework
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As Exceptions.WindowsApplicationException

            ' An exception already of this type keeps its own number and message instead of being
            ' wrapped a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim AppliExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            AppliExcep.ErrorNumber = enuExceptionNumber.AU4x8606_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", AppliExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw AppliExcep
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function
#End Region


#Region "Init"
    ''' <summary>
    ''' Initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim excWorkBook As Workbook
        Dim pFileInfosList As FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Création des informations sur dossiers source et destination
            Dim pFolderInfos = New FolderInfos With {
                    .SourceFolder = Paths.SourceFilePath,
                    .DestinationFolder = Paths(Resources)
                    }


            ' Création des informations sur le ficher
            pFileInfosList = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Ajout des informations sur le ficher à la collection de fichiers 
            pFolderInfos.FileInfosList.Add(pFileInfosList)

            ' Effectue la copie des fichiers.
            FileSystem.FileCopy(pFolderInfos)

            'Ouvre le fichier Excel depuis le dossier de travail
            excWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            excWorkBook.Activate()

            ' Maximizes the active window of the application, which is the workbook just
            ' activated.
            If Not excWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            'Lancement des tâches finales
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim AppliExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            AppliExcep.ErrorNumber = enuExceptionNumber.AU4x8606_Init_Error
            Trace.TraceError(String.Concat("Error : ", AppliExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw AppliExcep

        Finally
            pFileInfosList = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim excWorkBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try
            'Instanciation du workbook
            excWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajoute les cellules par défaut toujours sur la feuille 1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            ' Stock l'adresse de la cellule active avant l'exercice pour le debug.
            My.Component.InitComplete.ActiveCell(Resources, excWorkBook, workbookManager.ActiveCells)

            'Recupere le nombre de feuilles du classeur avant l'exercice pour le test du testcomplete
            workbookManager.SheetsCount = excWorkBook.Sheets.Count()

            'Récupère les noms des feuilles du classeur avant l'exercice pour le test du testcomplete
            For index = 1 To excWorkBook.Sheets.Count
                ' Sheets can also hold chart sheets. CType to Worksheet raises an exception for
                ' one, which is reported as AU4x8606_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(excWorkBook.Sheets(index), Worksheet).Name)
            Next

            'Sauvegarde du workbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim AppliExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            AppliExcep.ErrorNumber = enuExceptionNumber.AU4x8606_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", AppliExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw AppliExcep

        Finally
            excWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function
#End Region

#Region "Pretest"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim excWorkbook As Workbook = Nothing
        Dim ready As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Vérification des tâches communes
            ready = My.Component.PreTest.CommonTasks(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Vérifie qu'aucune cellule n'est en mode edition
            ready = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Vérifie la présence du Workbook ouvert
            ready = My.Component.PreTest.GetWorkBook(Me.Resources, excWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Vérifie que le workbook n'est pas hide
            ready = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Vérifie que le workbook est bien actif
            ready = My.Component.PreTest.IsWorkBookActive(Me.Resources, excWorkbook)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Vérifie que le nombre de feuilles de calculs n'a pas été modifié
            ready = My.Component.PreTest.IsSheetNumberOK(Me.Resources, excWorkbook, workbookManager.SheetsCount)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            'Vérifie les noms des feuilles de calculs du workbook
            ready = My.Component.PreTest.IsSheetsNameOK(Me.Resources, excWorkbook, workbookManager.SheetsNames)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Vérifie qu'il y a un tableau sur la première feuille.
            ready = My.Component.PreTest.IsListObjectsNumberOk(Resources, CType(excWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ready
            End If

            ' Vérifie que exactement 4 filtres ont été active.
            ready = My.Component.PreTest.CountFilterOk(Resources, CType(excWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), 4)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ready
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim ApplicationExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            ApplicationExcep.ErrorNumber = enuExceptionNumber.AU4x8606_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", ApplicationExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ApplicationExcep

        Finally
            excWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">Structure de sortie</param>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim exWorksheet As Worksheet = Nothing
        Dim excCell As String = String.Empty
        result = New Result

        'Mémorisation de la cellule active
        exWorksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
        excCell = My.Component.ApplicationManager.Application.ActiveCell.Address()

        'Selection de la cellule A1 pour éviter les bugs avec les filtres
        exWorksheet.Range("A1").Select()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' A sheet with nothing filtered is scored 0 here, before AutoFilter.Filters is read.
            If Not exWorksheet.FilterMode Then
                ' Reselectionne la cellule active
                exWorksheet.Range(excCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            End If

            ' The order of these branches decides the feedback. Column 4 must be filtered, column
            ' 2 must be filtered, and columns 1 and 3 must not be, before the criteria of column 4
            ' are examined. Filters(n) counts columns from 1 within the autofilter range.
            If Not exWorksheet.AutoFilter.Filters(4).On Then
                ' Reselectionne la cellule active
                exWorksheet.Range(excCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

            ElseIf Not exWorksheet.AutoFilter.Filters(2).On Then
                ' Réponse : B) Toutes les valeurs 
                ' Le filtre pour montrer toutes les valeurs a été mis en place.
                ' Reselectionne la cellule active
                exWorksheet.Range(excCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)
            ElseIf exWorksheet.AutoFilter.Filters(1).On Or exWorksheet.AutoFilter.Filters(3).On Then
                ' Réponse : D) Uniquement les valeurs extrémes.
                ' Les filtres leurs valeurs inférieures et supérieures sont actifs.
                ' Reselectionne la cellule active
                exWorksheet.Range(excCell).Select()

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

                ' Réponse : C) Trop proche des extrêmes
                ' Un filtre sur la dernière colonne existe. 
            ElseIf Not IsCorrectFilter(exWorksheet.AutoFilter.Filters(4)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

            Else
                ' The score is either 0 or 100. No partial credit exists.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim ApplicationExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            ApplicationExcep.ErrorNumber = enuExceptionNumber.AU4x8606_Test_Error
            Trace.TraceError(String.Concat("Error : ", ApplicationExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ApplicationExcep

        Finally
            exWorksheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Reading Criteria2 when the filter has no second criterion raises an error. Any exception is
    ''' therefore taken to mean "no second criterion", and the value read is discarded.
    ''' </summary>
    Private Function HasCriteria2(ByVal filter As Microsoft.Office.Interop.Excel.Filter) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasCriteria2")

        Try
            ' Récupération du deuxième filtre. S'il est vide, une exception sera remontée.
            Dim test = filter.Criteria2
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCriteria2", "False")
            Return False
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "HasCriteria2", "True")
        Return True
    End Function

    ''' <summary>
    ''' The filter passes only as one AND pair whose two criteria read exactly "&gt;=81000" and
    ''' "&lt;=99000", in either order. For example, Criteria1 "&gt;=81000" with Criteria2
    ''' "&lt;=99000" passes, and so does the swapped pair. "&gt;=81000" with "&lt;99000", or
    ''' "&gt;80999" with "&lt;=99000", fails because the text is compared, not the number.
    ''' </summary>
    Private Function IsCorrectFilter(ByVal filter As Microsoft.Office.Interop.Excel.Filter) As Boolean
        ' Variable.
        Dim arrayMin As Object = Nothing
        Dim arrayMax As Object = Nothing
        Dim borneMin As String = ">=81000"
        Dim borneMax As String = "<=99000"

        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsCorrectFilter")

        Try
            ' Retourne faux si aucun filtre.
            If filter.Criteria1 Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "False")
                Return False
            End If

            ' Assignation du premier filtre.
            arrayMin = filter.Criteria1

            ' Retourne faux si les filtres sont des tableaux de valeurs.
            If TypeOf (arrayMin) Is Array Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "False")
                Return False
            ElseIf filter.Operator <> XlAutoFilterOperator.xlAnd Then ' Vérification de l'opérateur AND.
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "False")
                Return False
            End If

            ' Vérifie si le deuxième filtre existe.
            If Not HasCriteria2(filter) Then
                ' Retourne faux si le deuxième filtre est vide.
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "False")
                Return False
            End If

            ' Assignation du deuxième filtre.
            arrayMax = filter.Criteria2

            ' Vérifie si les filtres sont corrects.
            If Not (arrayMin.ToString = borneMin And arrayMax.ToString = borneMax) And _
                Not (arrayMin.ToString = borneMax And arrayMax.ToString = borneMin) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "False")
                Return False
            End If
        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter")
            Throw

        Catch ex As Exception
            Dim ApplicationExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction IsCorrectFilter de la classe : ", Me.GetType.ToString), ex)
            ApplicationExcep.ErrorNumber = enuExceptionNumber.AU4x8606_IsCorrectFilter_Error
            Trace.TraceError(String.Concat("Error : ", ApplicationExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter")
            Throw ApplicationExcep

        Finally
            arrayMin = Nothing
            arrayMax = Nothing
        End Try

        ' Retourne vrai si le filtre répond à la question.
        TraceHelp.FinTrace(Me.GetType.ToString(), "IsCorrectFilter", "True")
        Return True
    End Function

#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ready As AssignedUnit.ReadyState
        Dim excWorkBook As Workbook = Nothing


        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ready = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then

                ' Vérifie si le fichier pénalisant est présent, si oui on le ferme avant de revenir au navigateur 
                If ready.ReadyState = EnuReadyState.None Then

                    Dim closeReady As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If closeReady.ReadyState <> EnuReadyState.Ok Then
                        ' La fermeture du fichier a retourné une erreur, on arrete donc le testComplete et on revien au navigateur
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReady
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return ready
            End If

            'La cellule active ne doit pas être en mode Edit.
            ready = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des fichiers exceptés ceux de la formation
            ready = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des fichiers se trouvant dans le répertoire d'Jalralor
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ready.ReadyState <> EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim AppliExcep As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            AppliExcep.ErrorNumber = enuExceptionNumber.AU4x8606_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", AppliExcep.ToString))

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw AppliExcep

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
