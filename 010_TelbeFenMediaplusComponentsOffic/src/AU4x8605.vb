Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#Const TRACE = True

''' <summary>
''' Assigned unit for a filter exercise. PreInit and Init copy and open the template workbook, and
''' InitComplete records its sheets. PreTest checks that the workbook still has the expected shape.
''' Test scores the AutoFilter on the second table column. TestComplete closes the files and
''' restores user settings.
''' </summary>
Friend Class AU4x8605
    Inherits AssignedUnitModel

#Region " Constructeur "


    ''' <summary>
    ''' Chargé de l'instanciation de la classe AU4x8605
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub


#End Region

#Region " Propriétés "
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance, filled in InitComplete and read in PreTest.
    ''' </summary>
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' Obtient l'identifiant de l'unite affectée AU4x8605
    ''' </summary>
    ''' <value>L'identifiant Guid unique</value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Obtient l'objet de gestion des chemins
    ''' </summary>
    ''' <value>Les chemins propres à la ua</value>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' The value is stored in the base field pioPaths. The getter casts it back, which
            ' throws if the field holds another type.
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Chargé de réaliser les tâches de pré-initialisation de la classe
    ''' exécuté avant l'affichage de la conception de l'unité
    ''' </summary>
    ''' <returns>Un ReadyState positionné à 1 si la pré-initialisation s'est bien déroulée,
    ''' sinon un ReadyState positionné à 0 avec un message explicatif</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState

        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Dim oReadyState As ReadyState

        Try
            '1- Vérification que c'est la bonne application
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If


            '2- Instanciation de l'application, creation du document et feuille
            Dim szProcess As String = Resources.ApplicationProcessName
            '-- Taches communes avec les autres preinit.
            My.Component.PreInit.CommonTasks(szProcess, Nothing)

            '3- Sauvegarde des paramètres utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_PreInit_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString()))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae
        End Try

        'trace fin méthode
        Call TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit only runs when every step above succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Chargé de réaliser les taches d'initialisation de la classe à son ouverture
    ''' </summary>
    ''' <returns>Un ReadyState positionné à 1 si l'initialisation s'est bien déroulée,
    ''' sinon un ReadyState positionné à 0 avec un message explicatif</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState

        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim sfi As Base.Component.FileInfos = Nothing

        Try

            '1- Copie du fichier modèle dans le dossier TempFiles
            Dim sdi As New Base.Component.FolderInfos
            sdi.SourceFolder = Me.Paths.SourceFilePath
            sdi.DestinationFolder = Paths(Me.Resources)
            ' The copy is saved under File_DestinationName_1. The workbook opened below and the
            ' one PreTest looks up are both resolved from that same name.
            sfi = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            sdi.FileInfosList.Add(sfi)
            Base.Component.FileSystem.FileCopy(sdi)

            '2- Ouverture du classeur
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            '-- On active le fichier
            DirectCast(workBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '3- Taches communes avec les autres init.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_Init_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae
        Finally
            sfi = Nothing
        End Try

        'trace fin méthode
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Chargé de réaliser les tâches de pré-initialisation de la classe
    ''' exécuté après l'affichage de la conception de l'unité
    ''' </summary>
    ''' <returns>Un ReadyState positionné à 1 si l'initcomplete s'est bien déroulé,
    ''' un ReadyState positioné à 0 avec un message explicatif</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState

        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            oWB = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Positionnement de la cellule active sur A1
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1 _
                                                                   , "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, oWB, workbookManager.ActiveCells)
            'On stocke le nombre de feuilles
            workbookManager.SheetsCount = oWB.Sheets.Count
            'Pour chaque feuille, on stocke le nom
            For i As Integer = 1 To oWB.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(oWB.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saved after the active cell is set, so the file on disk holds that state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_InitComplete_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wae
        Finally
            oWB = Nothing
        End Try

        'trace fin méthode
        Call TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Chargé de réaliser les tâches de pré-test de la classe
    ''' exécuté avant la copie des réponses du stagiaire
    ''' </summary> 
    ''' <returns>Un ReadyState positionné à 1 si le pre-test c'est bien déroulé</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState

        'Création ou déclaration d'objets          
        Dim oReadyState As ReadyState
        Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            '1- Pre - Tests communs dans les CCG
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '2 - Activation de la fenêtre Excel
            My.Component.ApplicationManager.Activate()

            '3 – Test du mode édition
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '4 – pretest de l'existence de sauvegarde et récupération de l'objet workbook correspondant au fichier en cours
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, WorkBook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '5 - Le fichier ne doit pas être passé en "Masquer" par le précédent passage dans la même UA
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '6 - S’assurer que la fenêtre Excel concernée est active et déroulée complètement.
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, WorkBook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '7 – Vérifier que le nombre de feuilles dans le classeur est inchangé.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, WorkBook, workbookManager.SheetsCount)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '8 - Vérifier les noms des feuilles dans le classeur par rapport aux noms enregistrés.
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, WorkBook, workbookManager.SheetsNames)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '9 - La première feuille doit régulièrement contenir une table. Vérifier. 
            oReadyState = My.Component.PreTest.IsListObjectsNumberOk(Me.Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

            '10 - Vérifier sur la première feuille le nombre de filtres.
            oReadyState = My.Component.PreTest.CountFilterOk(Me.Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), 4)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_PreTest_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae
        Finally
            WorkBook = Nothing
        End Try

        'trace fin méthode
        Call TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Réalise la vérification des fonctionnalités de filtre et de tri du stagiaire
    ''' </summary> 
    ''' <param name="result">résultat fourni par la méthode Test de l'UA</param> 
    ''' <returns>Un ReadyState positionné à 1 si le test s'est correctement déroulé</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState

        result = New Interfaces.AssignedUnit.Result
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oSheetResponse As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim searchParam As String = String.Empty
        Dim resultCode As Integer = 0
        Dim strCriteria As String = String.Empty
        Dim strCriteria2 As String = String.Empty
        'Récupération de la plage pour remmettre à jour
        oSheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
        'Mémorisation de la cellule active
        searchParam = My.Component.ApplicationManager.Application.ActiveCell.Address
        'Sélection de la cellule de première feuille pour pouvoir apparaitre en début de réponse
        oSheet.Range("A1").Select()

        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            '********* TEST ETAT DES FILTRES *******

            '1 - Test actualisation du champ correspondant 
            'Vérification en premier si le stagaire à activé ou désactivé les filtres
            If (Not oSheet.FilterMode) Then
                'Remise en place du champ livrable
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Récupération de la feuille active
            oSheetResponse = DirectCast(My.Component.ApplicationManager.Application.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            'On teste si le filtre de la colonne "Service"" (colonne 2) est activé
            If (Not oSheetResponse.AutoFilter.Filters.Item(2).[On]) Then
                'Remise en place du champ livrable
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'retour à la cellule A1
            oSheet.Range("A1").Select()

            'Afin de voir si les autres filtres sont désactivés
            'On teste que les filtres des colonnes 1, 3 et 4 sont désactivés
            If (oSheetResponse.AutoFilter.Filters.Item(1).[On] Or oSheetResponse.AutoFilter.Filters.Item(3).[On] _
                                                   Or oSheetResponse.AutoFilter.Filters.Item(4).[On]) Then
                'On sélectionne la cellule concernée pour la remettre en place
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            '********* TEST CRITERE DU FILTRE "Service" *******

            'On teste l'opérateur du filtre de la colonne "Service" (colonne 2)
            If (oSheetResponse.AutoFilter.Filters.Item(2).[Operator] < Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlOr) Then
                'On sélectionne la cellule concernée pour la remettre en place
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'On teste le critère 1 et 2 du filtre de la colonne "Service" (colonne 2)
            If Not TypeOf oSheetResponse.AutoFilter.Filters.Item(2).Criteria1 Is System.Array Then
                ' Or does not short-circuit, so GetCriteria2 runs even when Criteria1 is Nothing.
                ' GetCriteria2 cannot throw, so both cases end in Html_Response_D.
                If (oSheetResponse.AutoFilter.Filters.Item(2).Criteria1 Is Nothing Or GetCriteria2(oSheetResponse.AutoFilter.Filters.Item(2)) = [String].Empty) Then
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If

                ' Catches criteria that are present but empty, which the Nothing test above lets
                ' through.
                If (oSheetResponse.AutoFilter.Filters.Item(2).Criteria1.ToString() = [String].Empty) Or _
                (oSheetResponse.AutoFilter.Filters.Item(2).Criteria2.ToString() = [String].Empty) Then
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            'On teste si l'opérateur est autre qu'un OR entre les 2 critères
            If (oSheetResponse.AutoFilter.Filters.Item(2).[Operator] > Microsoft.Office.Interop.Excel.XlAutoFilterOperator.xlOr) Then
                'On teste si le critère est un tableau (il y a plus de 2 lignes de données du tableau affichées)
                If Not TypeOf oSheetResponse.AutoFilter.Filters.Item(2).Criteria1 Is System.Array Then
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    'Là, on a 2 lignes => on cherche les index des 2 lignes dans le tableau
                    Dim arrCriteria1 As System.Array = DirectCast(oSheetResponse.AutoFilter.Filters.Item(2).Criteria1, System.Array)
                    resultCode = 0
                    ' Entries are read from index 1 to GetUpperBound(0) inclusive. Each one is
                    ' compared, ignoring case, with "=" followed by the resource value, so "=ABC"
                    ' matches a resource "abc".
                    For i As Integer = 1 To arrCriteria1.GetUpperBound(0)
                        If arrCriteria1.GetValue(i).ToString().ToLower() = "=" & Me.Resources.GetStringValue("Var_Filter1").ToLower() Or _
                                arrCriteria1.GetValue(i).ToString().ToLower() = "=" & Me.Resources.GetStringValue("Var_Filter2").ToLower() Then
                            resultCode += 1
                        End If
                    Next

                    'Si les 2 ok alors le stagiaire à saiz
                    If resultCode = 2 Then
                        'On sélectionne la cellule concernée pour la remettre en place
                        oSheet.Range(searchParam).Select()
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_B")
                        Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    End If
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            strCriteria = oSheetResponse.AutoFilter.Filters.Item(2).Criteria1.ToString()
            strCriteria2 = oSheetResponse.AutoFilter.Filters.Item(2).Criteria2.ToString()
            'On teste les critères
            If (Not (strCriteria.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) Or _
                       strCriteria.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower))) Then
                'On sélectionne la cellule concernée pour la remettre en place
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If (Not (strCriteria2.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) Or _
                       strCriteria2.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower))) Then
                'On sélectionne la cellule concernée pour la remettre en place
                oSheet.Range(searchParam).Select()
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si l'un seul des 2 filtres est saisi correctement
            If strCriteria.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter1").ToLower) Then
                ' Criteria1 only has to contain Filter1, but Criteria2 must match Filter2 exactly
                ' in one of four forms, ignoring case. For a value "abc", the forms "=abc",
                ' "*abc", "abc*" and "*abc*" pass, while "=abcd" or "<>abc" fail. Two criteria
                ' that both name Filter1 are rejected here as well.
                If (strCriteria2.ToLower <> "=" & Me.Resources.GetStringValue("Var_Filter2").ToLower) And _
                   (strCriteria2.ToLower <> "*" & Me.Resources.GetStringValue("Var_Filter2").ToLower) And _
                   (strCriteria2.ToLower <> Me.Resources.GetStringValue("Var_Filter2").ToLower & "*") And _
                   (strCriteria2.ToLower <> "*" & Me.Resources.GetStringValue("Var_Filter2").ToLower & "*") Then
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Si l'un seul des 2 filtres est saisi correctement
            If strCriteria.ToLower.Contains(Me.Resources.GetStringValue("Var_Filter2").ToLower) Then
                ' This mirrors the block above with the two values swapped. If Criteria1 contains
                ' both values, both blocks run, so Criteria2 has to satisfy both.
                If (strCriteria2.ToLower <> "=" & Me.Resources.GetStringValue("Var_Filter1").ToLower) And _
                   (strCriteria2.ToLower <> "*" & Me.Resources.GetStringValue("Var_Filter1").ToLower) And _
                   (strCriteria2.ToLower <> Me.Resources.GetStringValue("Var_Filter1").ToLower & "*") And _
                   (strCriteria2.ToLower <> "*" & Me.Resources.GetStringValue("Var_Filter1").ToLower & "*") Then
                    'On sélectionne la cellule concernée pour la remettre en place
                    oSheet.Range(searchParam).Select()
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            End If


            'Le stagiaire a réussi
            result.Score = 100
            ' Reached only when every check above has passed.
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_Test_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wae
        Finally
            oSheet = Nothing
            oSheetResponse = Nothing
        End Try
        'trace fin méthode
        Call TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Réalise les vérifications finales et la sauvegarde du classeur.
    ''' </summary> 
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState

        Dim oReadyState As ReadyState
        'trace début méthode
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            '******** TEST DU PROCESSUS GENERALE ********

            '1 - Actions communes
            oReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' Only a ReadyKo result closes the files in the working and template folders before
            ' returning. If that close fails, its state is returned in place of the original one.
            ' Other non-OK states return without closing anything.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            '2 Verifier que le mode edition est toujours present
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            '3 Fermeture du document (sauvegarde ou non), de l'application et suppression des fichiers de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            '4 Fermeture des classeurs Excel ouverts supplémentaires
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

            '5 Restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '-- Fermeture automatique de tous les fichiers si certains ont oublié d'être fermés
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", Me.GetType().ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8605_TestComplete_Error
            Trace.TraceError(String.Format("Error : {0}", wae.ToString))
            Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Call TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns Criteria2 as text, or an empty string when reading it raises any exception. Callers
    ''' can test for a missing second criterion without their own Try block.
    ''' </summary>
    Private Function GetCriteria2(ByVal filter As Microsoft.Office.Interop.Excel.Filter) As String
        Call TraceHelp.DebutTrace(Me.GetType().ToString, "GetCriteria2")
        Dim criteria As Object
        Try
            criteria = filter.Criteria2
        Catch ex As System.Exception
            Call TraceHelp.FinTrace(Me.GetType().ToString, "GetCriteria2", "retour chaine vide")
            Return [String].Empty
        End Try
        Call TraceHelp.FinTrace(Me.GetType().ToString, "GetCriteria2", "criteria.ToString")
        Return criteria.ToString()

    End Function

#End Region

#Region " Enumérations "

    ''' <summary>
    ''' Liste les numéros d'erreur
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        AU4x8605_PreInit_Error = 64510425
        AU4x8605_Init_Error = 64510426
        AU4x8605_InitComplete_Error = 64510427
        AU4x8605_PreTest_Error = 64510429
        AU4x8605_Test_Error = 64510431
        AU4x8605_TestComplete_Error = 64510432
    End Enum
#End Region

End Class
