Option Strict On
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Grading unit whose phases run in order: PreInit, Init, InitComplete, PreTest, Test,
''' TestComplete. The sheet count, sheet names and comment cells recorded in InitComplete are the
''' reference that PreTest checks the learner's workbook against.
''' </summary>
Friend Class AU4x8810
	Inherits AssignedUnitModel
	Private oUserParameters As Tools.UserParameters
	Private oWorkbookManager As Tools.WorkbookManager = New Tools.WorkbookManager

	''' <summary>
	''' Members take consecutive values from the first one, so PreInit is 64510790, Init 64510791,
	''' and so on up to TestComplete at 64510795. Inserting or reordering a member shifts every
	''' number after it.
	''' </summary>
	Private Enum enuExceptionNumber As Integer
		AU4x8810_PreInit_Error = 64510790
		AU4x8810_Init_Error
		AU4x8810_InitComplete_Error
		AU4x8810_PreTest_Error
		AU4x8810_Test_Error
		AU4x8810_TestComplete_Error
	End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
	End Property

	''' <summary>
	''' CType on pioPaths throws InvalidCastException if that field holds something other than
	''' Component.Paths.
	''' </summary>
	Protected Property Paths() As Component.Paths
		Get
			Return CType(pioPaths, Component.Paths)
		End Get
		Set(ByVal value As Component.Paths)
			pioPaths = value
		End Set
	End Property

	''' <summary>
	''' Aucune intervention dans le document ne peut être réalisée à ce stade. 
	''' </summary>
	Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' Every exit path below calls FinTrace before leaving, so each DebutTrace is always
		' matched by one FinTrace.
		DebutTrace(Me.GetType.ToString, "PreInit")
		Try
			'On teste le Guid pour voir si c'est la bonne application
			Dim retour As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' A ReadyState of Ok means the phase may go on. Any other value is returned unchanged
			' and the phase stops there.
			If retour.ReadyState <> ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreInit")
				Return retour
			End If

			Dim sAppName As String = Resources.ApplicationProcessName

			'On a un AU101 donc c'est Word et il faut fermer le doc actif pour avoir la main
			Dim oAu101 As My.Component.PreInit.AU101 = Nothing

			'Tâches à effctuer pour toutes les AU sauf 1x00 à 2x00
			My.Component.PreInit.CommonTasks(sAppName, oAu101)

            ' These are kept until TestComplete restores them. If an exception is thrown before
            ' this line, oUserParameters stays Nothing.
            oUserParameters = My.Component.PreInit.SaveUserParameters()

            '******************************************************
            '*******************Debut code specifique**************
            '******************************************************


        Catch ex As WindowsApplicationException
            ' WindowsApplicationException is rethrown with Throw so it keeps its own error number
            ' and stack. Any other exception is wrapped and given this phase's number.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_PreInit_Error, Integer)
            Trace.TraceError("Error : " & exNew.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw exNew
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

	''' <summary>
	''' Le modèle est chargé dans l'éditeur.
	''' </summary>
	Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As FileInfos

        Try
            Dim oFolderInfos As New FolderInfos

            'Initialisation du sourcefolder et destinationfolder
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            ' The resource key File_DestinationName_1 also locates the working file in PreTest and
            ' Init, so the name must stay the same in all three places.
            oFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            'Initialisation des noms de tous les fichiers à copier dans le répertoire cible 
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du modèle
            Dim oWorkbook As ExcelInterop.Workbook
            ' The copy in the destination folder is opened, not the source file, so the learner's
            ' changes never reach the source.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            oWorkbook.Activate()

            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "Init")
			Throw
		Catch ex As Exception
            Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_Init_Error, Integer)
            Trace.TraceError("Error : " & exNew.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw exNew
        Finally
            ' Finally runs on success and on exception, so the local reference is always cleared.
            oFileInfos = Nothing
			'******************************************************
			'*****************Fin Code specifique******************
			'******************************************************
		End Try

		FinTrace(Me.GetType.ToString, "Init")

		Return MyBase.Init()
	End Function

	''' <summary>
	''' Toutes les actions permettant de préparer le test sont effectués ici.
	''' </summary>
	Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkbook As ExcelInterop.Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "InitComplete")
		Try
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' This list belongs to oWorkbookManager, and PreTest checks these same entries. Add
            ' only appends, so running InitComplete twice on one instance would leave duplicate
            ' entries.
            Dim CommentCell As List(Of KeyValuePair(Of Integer, String)) = oWorkbookManager.CommentCells
            ' According to the PreTest comment, the key is the sheet: L13 on the first sheet and
            ' J16 on the second.
            CommentCell.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            CommentCell.Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, oWorkbookManager.CommentCells)

            Dim ActiveCell As List(Of KeyValuePair(Of Integer, String)) = oWorkbookManager.ActiveCells
            ActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, oWorkbookManager.ActiveCells)

            ' The count and names are taken after the comments are created and before the save.
            ' PreTest compares against them, so adding, removing or renaming a sheet makes the
            ' learner's workbook fail.
            oWorkbookManager.SheetsCount = oWorkbook.Sheets.Count
            ' The Sheets collection is indexed from 1. A chart sheet would fail the cast to
            ' Worksheet and surface as an InitComplete error.
            For i As Integer = 1 To oWorkbook.Sheets.Count
                oWorkbookManager.SheetsNames.Add(CType(oWorkbook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next
            ' The save puts the comments in the file on disk before the learner starts working.
            oWorkbook.Save()
            '******************************************************
            '*******************Debut code specifique**************
            '******************************************************

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & exNew.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exNew
        Finally
            oWorkbook = Nothing
            '******************************************************
            '*****************Fin Code specifique******************
            '******************************************************
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

	''' <summary>
	''' Cette méthode vérifie que l'AU est dans un état correct pour effectuer le test
	''' </summary>
	Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		Dim oWorkbook As ExcelInterop.Workbook = Nothing
        DebutTrace(Me.GetType.ToString, "PreTest")
		Try
			'On vérifie si l'AU est dans un état correct pour effectuer le test
			Dim retval As ReadyState = My.Component.PreTest.CommonTasks(Resources)

			' The checks run in this order and stop at the first failing state. The sheet and
			' comment checks below use the oWorkbook passed to GetWorkBook.
			If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
				FinTrace(Me.GetType.ToString, "PreTest")
				Return retval
			End If

			'On remet le focus sur l'application excel
			My.Component.ApplicationManager.Activate()

			'On vérifie avant le test que l'on est bien en mode edition
            retval = My.Component.PreTest.IsInEditMode(Resources)

            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Le WorkBook est-il bien actif
            retval = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Vérifier si le worbook est caché (pour ne pas être forcé à chaque fois qu'un test se lance de le laisser visible)
            retval = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Le WorkBook est-il bien actif
            retval = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Vérifier que nb de feuilles identique
            retval = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook, oWorkbookManager.SheetsCount)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Vérifier que nom feuilles identique
            retval = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, oWorkbookManager.SheetsNames)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

			'Vérifier que on retrouve bien le commentaire sur la cellule L13 de la page 1 et le commentaire sur la cellule J16 de la page 2
            retval = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, oWorkbookManager.CommentCells)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return retval
            End If

		Catch ex As WindowsApplicationException
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw
		Catch ex As Exception
			Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
			exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_PreTest_Error, Integer)
			Trace.TraceError("Error : " & exNew.ToString)
			FinTrace(Me.GetType.ToString, "PreTest")
			Throw exNew
		Finally
			oWorkbook = Nothing
			'******************************************************
			'*****************Fin Code specifique******************
			'******************************************************
		End Try

		FinTrace(Me.GetType.ToString, "PreTest")

		Return MyBase.PreTest()
	End Function

	''' <summary>
	''' La méthode Test
	''' </summary>
	''' <param name="result"></param>
	''' <remarks></remarks>
	Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
		' A new Result is created on every call. If an exception is thrown, it keeps its default
		' values.
		result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        DebutTrace(Me.GetType.ToString, "Test")
		Try
			'Protection du document
            If My.Component.ApplicationManager.Application.ActiveWorkbook.HasPassword = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A score of 0 is still a graded result, so the phase returns Ok rather than a
                ' failing state.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si tout va bien on rend le résultat
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exNew As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_Test_Error, Integer)
            Trace.TraceError("Error : " & exNew.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw exNew
        Finally
			'******************************************************
			'*****************Fin Code specifique******************
			'******************************************************
		End Try
		FinTrace(Me.GetType.ToString, "Test", "Ok")
		Return New ReadyState(ReadyState.EnuReadyState.Ok)
	End Function

	''' <summary>
	''' La méthode TestComplete
	''' </summary>
	Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")

		Try
			'On commence par vérifier que tout est OKy
			Dim retval As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
			If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
				' Only a state of None also closes the files in the working and template folders
				' before returning. Any other failing state returns without closing anything.
				If retval.ReadyState = ReadyState.EnuReadyState.None Then
					'Fermer aussi les modèles JalralorSurDemande si Template pas bon
                    Dim retvalClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
					If retvalClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
						FinTrace(Me.GetType.ToString, "TestComplete")
						Return retvalClose
					End If
				End If
				FinTrace(Me.GetType.ToString, "TestComplete")
				Return retval
			End If

            retval = My.Component.PreTest.IsInEditMode(Resources)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return retval
            End If

            ' The working file is closed first, then the other files, then the user parameters are
            ' restored. The workbooks the learner opened in the working and template folders are
            ' closed last.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            retval = My.Component.TestComplete.CloseOtherFiles(Resources)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return retval
            End If

            'Restoration des paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(oUserParameters)

            'Fermture des classeurs ouverts maintenant par l'utilisateur dans le repertoire de travail et de Templates
            retval = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If retval.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return retval
            End If

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exNew As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exNew.ErrorNumber = CType(enuExceptionNumber.AU4x8810_TestComplete_Error, Integer)
            Trace.TraceError("Error : " & exNew.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exNew
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        oWorkbookManager = Nothing
        '******************************************************
        '*****************Fin Code specifique******************
        '******************************************************

        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

End Class
