' Grades one spreadsheet exercise in Excel through a fixed series of phases. PreInit checks the
' application and saves the user's settings. Init copies the source workbook into the working
' folder and opens it. InitComplete adds a comment and an active cell, records baseline sheet and
' chart values, and saves the workbook. PreTest guards the learner's workbook, Test compares the
' chart's series overlap and gap width against the baseline, and TestComplete closes files and
' restores the settings. The phases share state through class fields, so each phase relies on the
' fields that earlier phases filled.
#Region " Imports "


Imports TelbeFen.Common
Imports TelbeFen.Common.Text
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports Microsoft.Office.Interop

#End Region


''' <summary>
''' Each overridden phase uses the same error pattern. A WindowsApplicationException is rethrown as
''' it is. Any other exception is wrapped with a phase-specific ErrorNumber, logged, and thrown. The
''' trace opened at the start of a phase is closed on most exit paths.
''' </summary>
Friend Class AU4x6411 : Inherits AssignedUnitModel

#Region " Attributes "

  ''' <summary>
  ''' Les paramètres de l'utilisateur
  ''' </summary>
  ''' <remarks></remarks>
  Private userParameters As Tools.UserParameters

#End Region


#Region "Propriétés"

  ''' <summary>
  ''' Class gérant le classeur
  ''' </summary>
  ''' <remarks></remarks>
  Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

#End Region


  ''' <summary>
  ''' Gives each phase its own error number, so a logged wrapped exception shows which phase failed.
  ''' </summary>
  Private Enum enuExceptionNumber

    AU4x6411_PreInit_Error = 12370472
    AU4x6411_Init_Error = 12370473
    AU4x6411_InitComplete_Error = 12370474

    AU4x6411_PreTest_Error = 12370475
    AU4x6411_Test_Error = 12370476

    AU4x6411_TestComplete_Error = 12370477

  End Enum


  Public Overrides ReadOnly Property Guid() As System.Guid
    Get

    End Get
  End Property

#Region " Propriétés "

  ''' <summary>
  ''' Emplacement des dossiers de travail
  ''' </summary>
  Protected Shadows Property Paths() As Component.Paths
    'Obligatoire pour pouvoir modifier la portée de la propriété spécialisée
    Get
      ' CType on this reference only casts the base field. If pioPaths holds an incompatible type,
      ' the getter throws InvalidCastException instead of returning Nothing.
      Return CType(Me.pioPaths, Component.Paths)
    End Get
    Set(ByVal value As Component.Paths)
      Me.pioPaths = value
    End Set
  End Property

#End Region
#Region " Init "

  ''' <summary>
  ''' Diagramme : Pré-initialiser
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function PreInit() As AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

    Try

      'Contrôle de l'application
      Dim state As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
      ' A non-Ok application check ends the phase early and returns that state as it is. Common
      ' tasks and user-parameter saving then do not run.
      If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return state
      End If

      'Exécuter les tâches communes à la pré-initialisation
      My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

      'Sauvegarder les paramètres de l'utilisateur
      userParameters = My.Component.PreInit.SaveUserParameters()

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_PreInit_Error
      Trace.TraceError("Error : " & oneException.ToString)

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

      Throw oneException

    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

    ' Reached only when every step succeeded; the base class then decides the final state.
    Return MyBase.PreInit

  End Function

  ''' <summary>
  ''' Diagramme : Initialiser
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function Init() As AssignedUnit.ReadyState

    Dim FileInfosObj As FileInfos

    Dim FolderInfosObj As FolderInfos

    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

    Try

      '  On renseigne les éléments de la classe
      FolderInfosObj = New FolderInfos()

      '  Ajouter les infos du folder
      FolderInfosObj.SourceFolder = Me.Paths.SourceFilePath
      ' The destination comes from the resource-indexed Paths. The workbook opened below and the
      ' folder given to FinalTasks come from that same Paths object, so all three must agree.
      FolderInfosObj.DestinationFolder = Me.Paths(Me.Resources)

      '  Ajouter une nouvelle infos du Fichier
      FileInfosObj = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                   Me.Resources.GetStringValue("File_DestinationName_1"))

      '  Ajouter une nouvelle valeur au tableauFileInfos
      FolderInfosObj.FileInfosList.Add(FileInfosObj)

      ' On copie les fichiers dans le dossier de destination
      FileSystem.FileCopy(FolderInfosObj)

      ' Ouvrir
      workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

      ' Activer le classeur
      workbook.Activate()

      ' Maximizes the active window, which is the workbook's window after Activate.
      If workbook IsNot Nothing Then
        ' Agrandir la fenêtre
        My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
      End If

      ' Effectuer les tâches finales.
      My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_Init_Error
      Trace.TraceError(String.Concat("Error : ", oneException.ToString))

      TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

      Throw oneException

    Finally

      'Clear
      workbook = Nothing

      ' Only the local references are cleared; the opened workbook stays open for the following
      ' phases.
      FileInfosObj = Nothing

      FolderInfosObj = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

    Return MyBase.Init

  End Function

  Public Overrides Function InitComplete() As AssignedUnit.ReadyState

    Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
    Dim chartObjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
    Dim sheetChart As Microsoft.Office.Interop.Excel.Chart = Nothing
    Dim serieGroup As Microsoft.Office.Interop.Excel.ChartGroup = Nothing
    TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

    Try

      ' Works on the active workbook, the one Init opened and activated.
      workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
      ' Ajouter un commentaire
      workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
      ' The same CommentCells list is checked later by IsCommentOK in PreTest, so the pair added
      ' here defines what the learner's workbook must still contain.
      My.Component.InitComplete.CreateComment(Me.Resources, workbook, workbookManager.CommentCells)

      ' Définir la cellule active
      workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
      ' The pair added here sets the active cell of the working workbook before it is saved.
      My.Component.InitComplete.ActiveCell(Me.Resources, workbook, workbookManager.ActiveCells)

      Dim intLoop As Integer


      ' Récupération des feuilles de travail
      workbookManager.SheetsCount = workbook.Sheets.Count
      ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count. A sheet that is
      ' not a Worksheet makes the CType fail, and that error is wrapped as the InitComplete error.
      For intLoop = 1 To workbook.Sheets.Count
        workbookManager.SheetsNames.Add(CType(workbook.Sheets.Item(intLoop), Microsoft.Office.Interop.Excel.Worksheet).Name)
      Next
      ' The baseline chart is taken from the first sheet's first chart object. If either is
      ' missing, Item(1) throws and the phase fails with the wrapped error.
      sheet = workbook.Sheets.Item(1)

      chartObjects = sheet.ChartObjects()
      sheetChart = CType(chartObjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

      serieGroup = CType(sheetChart.ChartGroups(), Microsoft.Office.Interop.Excel.ChartGroups).Item(1)
      ' Stores the original overlap and gap width of the first chart group. Test compares the
      ' learner's chart against these two numbers.
      seriesOverLap = serieGroup.Overlap
      seriesGapWidth = serieGroup.GapWidth

      ' Sauvegarder
      My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_InitComplete_Error
      Trace.TraceError(String.Concat("Error : ", oneException.ToString))

      TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

      Throw oneException

    Finally

      'Clear
      workbook = Nothing
      sheet = Nothing
      chartObjects = Nothing
      sheetChart = Nothing
      serieGroup = Nothing

    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

    Return MyBase.InitComplete

  End Function

#End Region


#Region "Test"

  ''' <summary>
  ''' Diagramme : Pré-tester
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function PreTest() As AssignedUnit.ReadyState


    Dim State As ReadyState

    Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

    TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

    Try
      ' Exécuter les tâches communes à la pré-réalisation
      State = My.Component.PreTest.CommonTasks(Me.Resources)


      ' Each check below returns the first non-Ok state, so the order sets which message the user
      ' sees. Edit mode is checked before any workbook access.
      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      My.Component.ApplicationManager.Activate()

      ' On contrôle que l'application est en mode édition
      State = My.Component.PreTest.IsInEditMode(Me.Resources)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' On contrôle l'existence du classeur
      State = My.Component.PreTest.GetWorkBook(Me.Resources, WorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        Return State
      End If

      ' ** on contrôle que le Workbook n'est pas caché
      State = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' ** on contrôle que le classeur est actif 
      State = My.Component.PreTest.IsWorkBookActive(Me.Resources, WorkBook)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If
      ' ** on contrôle le nombre de feuilles

      State = My.Component.PreTest.IsSheetNumberOK(Me.Resources, WorkBook, Me.workbookManager.SheetsCount)


      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If
      ' On contrôle les noms des feuilles

      State = My.Component.PreTest.IsSheetsNameOK(Me.Resources, WorkBook, Me.workbookManager.SheetsNames)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If
      ' On contrôle la présence d'un commentaire dans la cellule K9
      State = My.Component.PreTest.IsCommentOK(Me.Resources, WorkBook, Me.workbookManager.CommentCells)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' The chart field is passed to IsChartOK and All5SeriesOK, and Test reads that same field
      ' later.
      State = My.Component.PreTest.IsChartOK(Me.Resources, WorkBook, 1, chart)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      State = My.Component.PreTest.All5SeriesOK(Me.Resources, WorkBook, 1, chart)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' H4:K8 covers 4 columns by 5 rows, 20 cells. The checks on it run in this order: empty,
      ' valid, Double type, zero value. A blank cell is therefore reported before a type mismatch.
      State = My.Component.PreTest.IsEmptyCell(Me.Resources, WorkBook.Sheets.Item(1), New String() {"H4:K8"})
      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' ** Les cellules de résultats : H4 à K8 doivent être valides
      State = My.Component.PreTest.IsValidCell(Me.Resources, WorkBook.Sheets.Item(1), New String() {"H4:K8"})

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' Les cellules de résultats doivent contenir des nombres
      State = My.Component.PreTest.TypeCellsOk(Me.Resources, WorkBook.Sheets.Item(1), New String() {"H4:K8"}, "Double", False)

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

      ' Y a t-il une valeur nulle dans une cellule de résultat ? 
      State = My.Component.PreTest.valueZeroInCells(Me.Resources, WorkBook.Sheets.Item(1), New String() {"H4:K8"})

      If Not State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return State
      End If

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_PreTest_Error
      Trace.TraceError(String.Concat("Error : ", oneException.ToString))

      TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

      Throw oneException

    Finally

      ' Only the local reference is cleared; the chart field kept for Test is left untouched.
      WorkBook = Nothing


    End Try

    TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
    Return MyBase.PreTest

  End Function

  ''' <summary>
  ''' These fields pass data between phases. The two integers hold the baseline from InitComplete,
  ''' and chart is the chart object that Test inspects.
  ''' </summary>
  Dim seriesOverLap As Integer
  Dim seriesGapWidth As Integer
  Dim chart As Microsoft.Office.Interop.Excel.Chart = Nothing

  ''' <summary>
  ''' Diagramme : Tester
  ''' </summary>
  ''' <param name="result"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
    Dim serieGroup As Microsoft.Office.Interop.Excel.ChartGroup = Nothing

    ' The result is created before the Try, so the caller's ByRef variable always holds a fresh
    ' Result, even when the phase throws.
    result = New Client.Plugin.Interfaces.AssignedUnit.Result

    TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

    Try
      ' Reads the first chart group, the same group whose baseline InitComplete recorded. A
      ' Nothing chart field throws here, and the error is wrapped as the Test error.
      serieGroup = CType(chart.ChartGroups(), Microsoft.Office.Interop.Excel.ChartGroups).Item(1)

      ' Vérifier la forme
      If serieGroup.Overlap >= seriesOverLap Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
        ' A failed check still returns Ok. The ReadyState reports that the run completed, and the
        ' score of 0 carries the grade.
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Vérifier l'épaisseur
      If serieGroup.GapWidth <= seriesGapWidth Then
        result.Score = 0
        result.Message = Me.Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
        Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)
      End If


      ' Performe result.
      result.Score = 100
      result.Message = Me.Resources.HtmlWellDone

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_Test_Error
      Trace.TraceError("Error : " & oneException.ToString)

      TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

      Throw oneException


    Finally
      'Clear
      serieGroup = Nothing
      ' Clearing the field means a second Test call finds chart as Nothing unless it is filled
      ' again in between.
      chart = Nothing

    End Try


    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
    Return New AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

  End Function
#End Region

#Region "TestComplete"


  Public Overrides Function TestComplete() As AssignedUnit.ReadyState

    TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

    Try
      ' Exécuter les tâches communes 
      Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
      If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
        ' When the common tasks return None, the files in the working and template folders are
        ' still closed before returning. The close state is returned if that step fails, and the
        ' original state otherwise.
        If state.ReadyState = ReadyState.EnuReadyState.None Then
          Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
          If Not closeState.ReadyState = ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Return closeState
          End If
        End If
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return state
      End If

      'Contrôler que l'application est en mode édition
      state = My.Component.PreTest.IsInEditMode(Me.Resources)
      If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return state
      End If

      'Fermer le fichier de travail
      My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


      'Fermer les fichiers ouverts par l'utilisateur
      state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
      If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return state
      End If

      'Rétablir les paramètres utilisateurs
      My.Component.TestComplete.RestoreUserParameters(userParameters)

      'Fermer les fichiers du dossier Jalralor
      state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
      If Not state.ReadyState = ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return state
      End If

    Catch WindowsApplicationExceptionObj As WindowsApplicationException

      TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

      Throw

    Catch GeneralException As Exception

      Dim oneException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, GeneralException)
      oneException.ErrorNumber = enuExceptionNumber.AU4x6411_TestComplete_Error
      Trace.TraceError("Error : " & oneException.ToString)

      TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

      Throw oneException

    End Try

    TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
    Return MyBase.TestComplete

  End Function
#End Region

End Class
