Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms


Friend Class AU4x8422
    Inherits AssignedUnitModel

#Region " Déclaration des variables "

    Private userParameters As Tools.UserParameters
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' CType raises InvalidCastException when pioPaths holds another Paths type.
            ' Nothing passes through as Nothing.
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' There is one consecutive number per method, so a logged ErrorNumber tells which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8422_PreInit_Error = 64510298
        AU4x8422_Init_Error = 64510299
        AU4x8422_InitComplete_Error = 64510300
        AU4x8422_PreTest_Error = 64510301
        AU4x8422_Test_Error = 64510302
        AU4x8422_TestComplete_Error = 64510303
        AU4x8422_ShapeTextBoxOK_Error = 64510304
    End Enum
#End Region

    ''''' <summary>
    ''''' Cette routine est appelée avant l'initialisation de l'unité assignée
    ''''' et concerne des tâches incontournables vérifiées côté client, 
    ''''' notamment la verification de la version d'office installée sur le poste
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko = The AU Can't be Restarded </returns>
    Public Overrides Function PreInit() As ReadyState

        Dim oReadyState As ReadyState
        Dim applicationName As String
        Dim AU101 As My.Component.PreInit.AU101 = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ''Check if ProductId, Version and SP is OK
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' On a failed application check the method returns before the common tasks run and
            ' before the user's settings are saved.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' traitement commun pour les AU d'Excel : s'il y a une erreur non trappé
            ' on fait un "Restart", car dans le pire des cas, 
            ' c'est une "assertion failed" de VB ou d'Excel qui nous empeche désormais de faire un "kill"
            applicationName = Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(applicationName, AU101)


            'On sauvegarde les paramètres Word ou Excel de l'utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged, so its
            ' own error number survives. Any other exception is wrapped below with this
            ' phase's number. The other methods follow the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU4x8422_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only after every check here has passed.
        Return MyBase.PreInit()

    End Function

    ''''' <summary>
    ''''' Sous réserve des tâches définies dans "PreInit", cette routine est ensuite appelée pour effectuer 
    ''''' l'initialisation de l'unité assignée
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok  = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko  = The AU Can't be Restarded </returns>        
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try

            ' traitement OBLIGATOIRE de copie du fichier de travail depuis le support magnétique
            ' attention: il doit porter le même nom que le "recorded file" et le "source media file"
            ' attention: son emplacement sst win8\user\AppData\Local\Jalralor_Mediaplus\Work\...

            ''' traitement du fichier de travail :  
            ''copie + ouverture
            Dim filesToCopy As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            filesToCopy.SourceFolder = Paths.SourceFilePath
            filesToCopy.DestinationFolder = Paths(Resources)

            'il doit porter le même nom que le "recorded file" et le "source media file"
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            filesToCopy.FileInfosList.Add(fileInfos)

            FileCopy(filesToCopy)

            '++++++++++++++++++++ AFFICHAGE EN PLEIN ECRAN
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            ' traitement commun: s'il y a une erreur non trappé
            ' on fait un "Restart", car dans le pire des cas, 
            ' c'est une "assertion failed" de VB ou d'Excel qui nous empeche désormais de faire un "kill"
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU4x8422_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ApplicationException
        Finally
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''''' <summary>
    ''''' Sous réserve des tâches définies dans "PreInit" et "Init", cette routine est appelée pour effectuer
    ''''' d'init après l'initialisation du composant
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok  = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko  = The AU Can't be Restarded </returns>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim shape As Microsoft.Office.Interop.Excel.Shape = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' ne pas créér/détruire l'objet application Excel dans cette AU, et pour l'appeler : utiliser OBLIGATOIREMENT "My.Component.ApplicationManager.Application"
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' K9 is the cell that gets the comment which IsCommentOK checks in PreTest.
            ' CreateComment reads this list, so the entry must be added before the call.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            ' G2 is added before ActiveCell is called for the same reason: the call reads the
            ' list.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' The count and names come from the workbook as copied and opened in Init. PreTest
            ' compares the learner's workbook with this starting state, so adding, removing or
            ' renaming a sheet stops the pretest.
            workbookManager.SheetsCount = wb.Sheets.Count

            'Récupération des noms des différentes feuilles de calcul
            For iSheetIndex As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(wb.Sheets(iSheetIndex).Name)
            Next

            ' Only sheet 1 is scanned for the text box, and Test and PreTest also read sheet
            ' 1. Moving the box to another sheet breaks all three.
            ws = wb.Sheets(1)
            ' Only the first text box met in the sheet's Shapes order is recorded. Any later
            ' text box is ignored by every check.
            For i As Integer = 1 To ws.Shapes.Count
                shape = ws.Shapes.Item(i)

                If shape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(shape.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                    Exit For 'On enregistre qu'une zone de texte
                End If
            Next

            ' The save runs after the comment and the active cell are set, so the file on disk
            ' already holds them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = enuExceptionNumber.AU4x8422_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ApplicationException
        Finally
            wb = Nothing
            ws = Nothing
            shape = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''''' <summary>
    ''''' Cette routine est appelée avant le test de l'unité assignée
    ''''' et concerne des tâches incotournables vérifiées côté client
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko = The AU Can't be Restarded </returns>
    Public Overrides Function PreTest() As ReadyState

        ' Traiter ici les vérifications avant le début du test
        ' NB: il y a 2 étapes de vérification : le "pretest" puis le "test"
        ' si le "pretest" n'est pas OK, on se contente de mettre une popup explicative au Stagiaire,
        ' par contre si le "test" n'est pas OK, alors on lui met une croix rouge + cette popup
        Dim oReadyState As ReadyState
        Dim wbWorkingFile As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Each check returns the first non-Ok state it meets, so the order of these calls
            ' decides which message the learner sees.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Si le logiciel n'est application launcher on le lance
            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Activation du classeur de travail
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, wbWorkingFile, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Si le buzy-file est visible
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie que le document de travail est bien le fichier actif
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wbWorkingFile)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérifie qu'il y a bien le nombre de feuilles de calcul attendu
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wbWorkingFile, workbookManager.SheetsCount)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que le document de travail comporte bien les feuilles de calcul attendues
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wbWorkingFile, workbookManager.SheetsNames)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que le commentaire est présent
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wbWorkingFile, workbookManager.CommentCells)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que la bulle est présente
            oReadyState = My.Component.PreTest.IsShapeOK(Resources, wbWorkingFile, 1, workbookManager.Shape)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'Vérification que la feuille contenant la zone est présente
            oReadyState = ShapeTextBoxOK(Resources, wbWorkingFile.Sheets(1), workbookManager.Shape(0).Key)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x8422_PreTest_Error)
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ApplicationException
        Finally
            wbWorkingFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    ''''' <summary>
    ''''' Sous réserve des tâches définies dans "PreInit", "Init" et "PreTest", 
    ''''' cette routine est ensuite appelée pour effectuer le test de l’unité assignée
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok  = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko  = The AU Can't be Restarded </returns>
    Public Overrides Function Test(ByRef [result] As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' traitement de vérification du test
        ' On doit définir [result].Score = 0 ou 100
        Dim shape As Microsoft.Office.Interop.Excel.Shape = Nothing
        ' result is replaced before the Try, so the caller never keeps an earlier Result, even
        ' when an exception is thrown.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' The box is looked up by the name recorded in InitComplete, on sheet 1 of the
            ' active workbook rather than a workbook opened by path. PreTest has already
            ' checked that the working file is the active one. If the learner renames the box,
            ' Item raises and the error is reported with the Test error number.
            shape = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Shapes.Item(workbookManager.Shape(0).Key)

            ' Excel packs a colour as red + green*256 + blue*65536, so 16777215 is 255 +
            ' 255*256 + 255*65536, which is pure white. A box still filled in white scores 0
            ' with the SRF message, and the 3D check below is never reached.
            If shape.Fill.ForeColor.RGB = 16777215 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' A wrong answer still returns Ok. The outcome is carried only by
                ' result.Score, which is always 0 or 100.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'Vérification que la zone a subi l'effet 3D attendu
            If shape.ThreeD.PresetCamera <> CType(25, Microsoft.Office.Core.MsoPresetCamera) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x8422_Test_Error)
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ApplicationException
        Finally
            shape = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''''' <summary>
    ''''' Cette routine est appelée une fois le test de l’unité assignée achevée
    ''''' (qu’il s’agisse d’une réussite du test ou non). Elle détermine la marche 
    ''''' à suivre (validation simple, erreur, validation avec restart, etc.)
    ''''' </summary>
    ''''' <returns>ReadyState.EnuReadyState.Ok = Succes
    ''''' ReadyState.EnuReadyState.ShowDialogAndStartAgain = The AU Could be Restarded 
    ''''' ReadyState.EnuReadyState.Ko = The AU Can't be Restarded </returns>        
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim oReadyState As ReadyState

            '  - si le btnStop a été détecté dans PreTest ou PreInit, 
            '    la méthode effectue un ciblage de la bonne "classe" du plugin 
            '    puis une fermeture silencieuse de l’application hôte 
            '    (sans enregistrement éventuel des données)
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only the Restartable case closes the files left open in the folders. Every
                ' other non-Ok state is returned directly. The original state is returned
                ' unless the closing itself fails, and this path does not call
                ' RestoreUserParameters.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    ' AvoidingNonClosedDocument if the test is in RestartableBackgroundtest
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' TestComplete runs the edit-mode check again, so no file is closed while a cell
            ' is still being edited.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            '  - si qu'il n'y a pas eu de pb lors du PreTest,
            '    la fin du test se terminera bien par la sauvegarde (éventuelle) des données
            '    puis par une fermeture silencieuse de l'application. A utiliser la plupart du temps.

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' userParameters was saved in PreInit. PreInit leaves it Nothing when it returns
            ' early on the application check.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x8422_TestComplete_Error)
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ApplicationException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete

    End Function

    Friend Function ShapeTextBoxOK(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal nameTextBox As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim message As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "ShapeTextBoxOK")

        ' A name that is not on the sheet makes Shapes.Item raise. That lands in the generic
        ' catch below with the ShapeTextBoxOK error number.
        Try
            ' A shape other than a notched right arrow warns the learner and asks to start again.
            ' This is treated as a pretest problem, not as a wrong answer.
            If sheet.Shapes.Item(nameTextBox).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow Then
                message.Message = resources.GetStringValue("General_Message_D")
                message.Title = resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = MessageBoxButtons.OK
                message.Icon = MessageBoxIcon.Exclamation

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ShapeTextBoxOK", "ShowDialogAndStartAgain")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ShapeTextBoxOK", "Ok")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ShapeTextBoxOK")
            Throw
        Catch ex As Exception
            Dim ApplicationException As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille", ex)
            ApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU4x8422_ShapeTextBoxOK_Error)
            System.Diagnostics.Trace.TraceError("Error : " & ApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ShapeTextBoxOK")
            Throw ApplicationException
        Finally

        End Try
    End Function

End Class
