Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Class AU4x8507
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit and restored in TestComplete. It stays Nothing if PreInit fails before the
    ''' save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the snapshot taken in InitComplete (comment cells, active cells, sheet count and
    ''' names) that PreTest compares against. Each InitComplete call adds its cell entries again.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' One number per phase. It is set only on exceptions wrapped here, so a trace shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8507_PreInit_Error = 64510392
        AU4x8507_Init_Error = 64510393
        AU4x8507_InitComplete_Error = 64510394
        AU4x8507_PreTest_Error = 64510395
        AU4x8507_Test_Error = 64510396
        AU4x8507_TestComplete_Error = 64510397
    End Enum
#End Region

#Region "Fonction de l'U.A"

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Entête des fichiers de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'informations pour savoir si nous pouvons travailler sur l'application
            Dim returnInfos As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin du fichier de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return returnInfos
            End If
            'Recherche l'application indiquée dans la configuration (AU101) par son nom, et la stocke dans la méthode commune
            Dim strAppliName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(strAppliName, au101)

            'Sauvegarde de paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, keeping its own ErrorNumber. Any
            ' other exception is wrapped with this phase's number.
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Err
        End Try

        'Fin du fichier de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the application check is Ok and the user parameters were saved.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Entête des fichiers de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim flsFiles As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            'Copy des fichiers depuis le répertoire cache vers le répertoire de travail
            Dim flsSource As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Resources)}
            ' The destination name must match the one PreTest uses to find the working file, or
            ' PreTest reports the workbook as missing.
            flsFiles = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            flsSource.FileInfosList.Add(flsFiles)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(flsSource)

            'Récupère le workbook 1 puis l'active
            Dim wksWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wksWorkbook.Activate()

            'Mise en mode plein écran
            If wksWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            'Affichage des onglets
            My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch ex As WindowsApplicationException
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Err
        Finally
            flsFiles = Nothing
        End Try

        'Fin du fichier de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Works on ActiveWorkbook, so it relies on Init having opened and activated the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wksWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'Entête des fichiers de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Récupère le workbook 1 de l'application excel
            wksWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajoute dans la liste des commentaires à ajouter
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            'Création des commentaires
            My.Component.InitComplete.CreateComment(Resources, wksWorkbook, workbookManager.CommentCells)

            'Ajoute dans la liste des cellules à activer
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H1"))
            'placement des curseurs sur les differentes workbook
            My.Component.InitComplete.ActiveCell(Resources, wksWorkbook, workbookManager.ActiveCells)

            'Nombre de feuilles dans le workbook 1
            workbookManager.SheetsCount = wksWorkbook.Sheets.Count
            'Noms de toutes les feuilles du workbook 1
            For i As Integer = 1 To wksWorkbook.Sheets.Count
                ' Every sheet must be a worksheet. Any other sheet type fails this conversion and
                ' is reported as InitComplete_Error.
                Dim wksSheet As Microsoft.Office.Interop.Excel.Worksheet = wksWorkbook.Sheets.Item(i)
                workbookManager.SheetsNames.Add(wksSheet.Name)
            Next
            'Enregistre le fichier à la fin de l'inittialisation
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'Fin du fichier de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Err
        Finally
            wksWorkbook = Nothing
        End Try

        'Fin du fichier de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Checks run in order and the first non-Ok result is returned. GetWorkBook is the only step
    ''' that can set wksWorkbook, so the checks that follow it must stay after it.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wksWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'entete des fichiers de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim returnInfos As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            ' Excel is brought to the front before the edit-mode check.
            My.Component.ApplicationManager.Activate()
            'MODE EDITION
            returnInfos = My.Component.PreTest.IsInEditMode(Me.Resources)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'Récupère le workbook 1 de l'application uniquement si le mode édition est enclanché
            returnInfos = My.Component.PreTest.GetWorkBook(Me.Resources, wksWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'vérifie que la feuille n'est pas masquée
            returnInfos = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'vérifie que le workbook est bien actif
            returnInfos = My.Component.PreTest.IsWorkBookActive(Me.Resources, wksWorkbook)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'vérifie que le nombre de feuilles du workbook n'a pas été modifié par rapport à celui initialisé dans l'init complete
            returnInfos = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wksWorkbook, workbookManager.SheetsCount)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'vérifie que le nom des feuilles soit toujours le même que celui initialisé dans l'init complete
            returnInfos = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wksWorkbook, workbookManager.SheetsNames)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

            'Vérifie la présence du commentaire
            returnInfos = My.Component.PreTest.IsCommentOK(Me.Resources, wksWorkbook, workbookManager.CommentCells)
            If returnInfos.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnInfos
            End If

        Catch ex As WindowsApplicationException
            'fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Err
        Finally
            wksWorkbook = Nothing
        End Try

        'fin des fichiers de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scoring is all or nothing. Formula display is checked first, so a learner missing both gets
    ''' the formula message. A failed answer still returns Ok; only the score and message differ.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Replaced before any check, so the caller never sees a previous result, even when an
        ' exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'début du fichier de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Si l'affichage des formules n'est pas activé
            If My.Component.ApplicationManager.Application.ActiveWindow.DisplayFormulas = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            Dim db As New DialogBox


            'Récupère une liste d'Hwnd de Bdd
            If db.getHwndWindowList(Me.Resources.GetStringValue("Var_BddTitle"), Tools.ResourceManager.GetFormulaBddClass()).Count = Nothing Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when formulas are displayed and a database dialog window was found.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'Fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Err
        Finally
        End Try
        'Fin des fichiers de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Entête des fichiers de traces
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' On CorrectButError, the files in the course folders are still closed before r is
            ' returned. If that closing fails, its own result is returned instead of r.
            Dim r As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None = True Then
                    'Fermeture des fichiers créés par l'utilisateur dans les dossiers Jalralor 
                    Dim rc As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Resources), Resources)
                    If rc.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        'Fin des fichiers de traces
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rc
                    End If
                End If
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return r
            End If

            'MODE EDITION
            r = My.Component.PreTest.IsInEditMode(Me.Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return r
            End If

            'si l'utilisateur avait créé ou modifier des objets dans le classeur il faut fermer le fichier sans le sauvegarder

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            ' If this returns non-Ok, the user parameters are not restored and the course folders
            ' are not closed.
            r = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return r
            End If
            'Restauration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermeture des fichiers créés par l'utilisateur dans les dossiers Jalralor 
            Dim retour As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Resources), Resources)
            If retour.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Fin des fichiers de traces
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            'Fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x8507_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & Err.ToString)
            'Fin des fichiers de traces
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Err
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        'Fin des fichiers de traces
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

End Class
