Option Strict On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit



''' <summary>
''' Grading step for the sparkline exercise, driven phase by phase through PreInit, Init,
''' InitComplete, PreTest, Test and TestComplete. Each phase opens a trace and closes it on every
''' exit path, whether it returns early, succeeds or throws.
''' </summary>
Friend Class AU4x8414
    Inherits AssignedUnitModel

#Region "Members"
    'Cette variable contient les paramètres utilisateur des applications Office
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds what InitComplete records: comment cells, active cells, and the sheet count and names.
    ''' PreTest compares the workbook against these, so the instance must live from InitComplete
    ''' through PreTest. It is created in the constructor so its lists exist before InitComplete
    ''' adds to them.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

#End Region

#Region "Methods"

    Public Sub New()
        MyBase.New()
        workbookManager = New Tools.WorkbookManager()
    End Sub


#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' DirectCast means pioPaths must hold a Component.Paths or Nothing; any other type
            ' throws InvalidCastException on every access.
            Return DirectCast(pioPaths, Component.Paths)
        End Get

        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Plugin Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.PreInit
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")

        Try

            ' If the application check fails, the method returns at once. userParameters is then
            ' never captured and stays Nothing for TestComplete.
            Dim retour As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If retour.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return retour
            End If

            ' Renseigne le nom du processus pour le fichier Lock/Unlock.
            Dim P_Application As String = Me.Resources.ApplicationProcessName

            ' Ferme le fichier Lock/Unlock si il est ouvert.
            Dim oAu101Test As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(P_Application, oAu101Test)

            ' Sauvegarde les paramètres utilisateur si ils ne l'ont pas été.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch wae As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown untouched, so
            ' their own ErrorNumber is kept. Only other exceptions are wrapped with this class's
            ' number.
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, Excp)

            ' Each phase has its own number, so the trace shows which phase failed.
            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_PreInit_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            ' Génère l'exception
            Throw Excp2
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when the checks above pass and nothing throws.
        Return MyBase.PreInit

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.Init
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Dim oFileInfo As Plugin.Base.Component.FileInfos

        Try

            ' Créé la structure des dossiers de travail (source, destination et template).
            Dim oFolderInfos As New Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            'Copy des fichiers dans le dossier de travail
            oFileInfo = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfo)

            ' The copy must finish before Open below. Both use the "File_DestinationName_1"
            ' resource, so the opened file is the fresh copy.
            Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            DirectCast(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            If Not oWorkBook Is Nothing Then
                ' ActiveWindow is maximized, which relies on the Activate above having made this
                ' workbook's window the active one.
                CType(My.Component.ApplicationManager.Application.ActiveWindow, Microsoft.Office.Interop.Excel.Window).WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Appel des tâches communes à la phase d'initialisation.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))


        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, Excp)

            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_Init_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            ' Génère l'exception
            Throw Excp2
        Finally
            ' Releases the reference whether the copy succeeded or threw.
            oFileInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.InitComplete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")

        Try
            ' Relies on the workbook opened in Init still being the active one.
            oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' PreTest later passes this same CommentCells list to IsCommentOK, so only the cells
            ' registered here are checked for changes.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkBook, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkBook, workbookManager.ActiveCells)

            ' Compte le nombre de sheets du fichier
            workbookManager.SheetsCount = oWorkBook.Sheets.Count

            ' Boucle de récupération des noms des feuilles.
            For iCpt As Integer = 1 To oWorkBook.Sheets.Count
                ' Sheets is 1-based and can also hold chart sheets. Casting a chart sheet to
                ' Worksheet would throw, which ends up as InitComplete_Error. Names are stored in
                ' sheet order for IsSheetsNameOK.
                workbookManager.SheetsNames.Add(DirectCast(oWorkBook.Sheets.Item(iCpt), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Enregistre le fichier.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, Excp)

            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_InitComplete_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            ' Génère l'exception
            Throw Excp2
        Finally
            oWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.PreTest
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Dim result As ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")

        ' The checks run in a fixed order and the first non-Ok result is returned unchanged.
        ' GetWorkBook must succeed before any later check that uses oWorkBook.
        Try
            'Verifie que l'utilisateur se trouve en gestion de contenu
            result = My.Component.PreTest.CommonTasks(Me.Resources)

            'Vérifie le resultat de la verification
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Réactive l'application avant la phase de test.
            My.Component.ApplicationManager.Activate()

            'Vérifie que l'environnement de travail est opérationnel
            result = My.Component.PreTest.IsInEditMode(Me.Resources)

            'Vérifie le resultat de la verification
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Recherche si le fichier de travail est retrouvé.
            result = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Checked by file name rather than through oWorkBook, so a hidden window is caught
            ' even though the workbook was found above.
            result = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie que le fichier de travail est actif.
            result = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie que le nombre de sheets du fichier est toujours correct.
            result = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook, workbookManager.SheetsCount)

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie que les noms des sheets sont toujours ok.
            result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, workbookManager.SheetsNames)

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie que les commentaires ne sont pas modifiés
            result = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, workbookManager.CommentCells)

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifie si les cellules destinées à la sparkline sont vides
            result = My.Component.PreTest.IsEmptyCell(Me.Resources, DirectCast(oWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K7"})

            ' Vérifie le resultat de la vérification.
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return result
            End If


        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, Excp)

            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_PreTest_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            ' Génère l'exception
            Throw Excp2
        Finally
            oWorkBook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        ' The base PreTest runs only when every check above returned Ok.
        result = MyBase.PreTest

        Return result

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.Test
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' The caller's Result is replaced first, so any earlier value is discarded even if this
        ' method later throws.
        result = New Plugin.Interfaces.AssignedUnit.Result
        Dim r As Microsoft.Office.Interop.Excel.Range = Nothing
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")

        Try
            ' Reads sheet 1 of ActiveWorkbook, not the workbook found in PreTest. It depends on
            ' IsWorkBookActive having confirmed that the working file is active. L4:L7 is the
            ' expected location: one sparkline per row, e.g. L4 drawn from H4:K4 and L7 from
            ' H7:K7.
            r = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("L4:L7")

            ' Vérifie s'il existe des sparklines.
            If r.SparklineGroups.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie le nombre de sparklines crées.
            If r.SparklineGroups.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verifie le type de la première sparkline.
            If r.SparklineGroups.Item(1).Type <> Microsoft.Office.Interop.Excel.XlSparkType.xlSparkLine Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie la plage de cellule de base de la sparkline.
            If r.SparklineGroups.Item(1).SourceData <> "H4:K7" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing, 0 or 100, with no partial credit.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, Excp)

            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_Test_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            ' Génère l'exception
            Throw Excp2
        Finally
            ' Releases the COM range reference on every exit path.
            r = Nothing
        End Try

        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")

        Return New ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la fonction AssignedUnit.ReadyState.TestComplete
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")

        Try

            Dim result As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Vérifie le resultat de la verification
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Component_Error triggers cleanup of the working and template folders
                ' before returning. Any other non-Ok result returns straight away with files left
                ' open.
                If result.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Ferme tous les fichiers presents dans les dossiers de travail et de modèles
                    Dim oReadyState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Me.Resources)
                    If oReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return oReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return result
            End If

            'Vérifie que l'utilisateur se trouve en gestion de contenu
            result = My.Component.PreTest.IsInEditMode(Resources)
            'Vérifie le resultat de la verification
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Its return value is not checked, so the steps below always run after this call.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Ferme tous les fichiers excel restant
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            'Vérifie le resultat de la verification
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restaure la value initiale des parametres modifier par le plugin
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Ferme tous les fichiers presents dans les dossiers de travail et de modèles
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Me.Resources)
            If result.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            '  Object Exceptions.WindowsApplicationException
            Throw
        Catch Excp As Exception
            ' Creation d'une exception ApplicationException en passant l'exception d'origine au constructeur
            Dim Excp2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, Excp)

            Excp2.ErrorNumber = AU4x8414.enuExceptionNumber.AU4x8414_TestComplete_Error

            Trace.TraceError("Error : " & Excp2.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            ' Génère l'exception
            Throw Excp2
        End Try


        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Enumération des numéro d'exception
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' Values must stay distinct across phases, since callers identify the failing phase by
        ''' ErrorNumber.
        ''' </summary>
        AU4x8414_PreInit_Error = 64510221
        AU4x8414_Init_Error = 64510222
        AU4x8414_InitComplete_Error = 64510224
        AU4x8414_PreTest_Error = 64510225
        AU4x8414_Test_Error = 64510227
        AU4x8414_TestComplete_Error = 64510228

    End Enum

#End Region


End Class
