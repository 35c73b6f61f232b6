' Grades one Word table-formatting exercise by overriding the plugin lifecycle of
' AssignedUnitModel: PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks
' the application and saves the user's settings. Init copies the source document into the working
' folder and opens that copy, and InitComplete records its theme so PreTest can later detect a
' theme change. PreTest runs a chain of document, view, bookmark, table-structure and theme checks
' that stops at the first non-Ok state, then Test scores the first row of the first table and
' TestComplete restores settings and closes files. The phases share the document, row1,
' userParameters and initThemeProperties fields, so they must run in that order.
Option Explicit On
Option Infer Off
Option Strict On

Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

''' <summary>
''' Each public override follows the same pattern. It opens a trace with DebutTrace and closes it
''' with FinTrace on every exit path. It rethrows a WindowsApplicationException unchanged so the
''' error number set further down survives. It wraps any other exception in a
''' WindowsApplicationException that carries this class's number for that phase.
''' </summary>
Class AU3x8506
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' One error number per lifecycle phase and per private check. The values are consecutive, so a
    ''' logged ErrorNumber identifies exactly which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Set on the wrapping exception when PreInit fails on anything other than a
        ''' WindowsApplicationException.
        ''' </summary>
        AU3x8506_PreInit_Error = 74521709
        AU3x8506_Init_Error = 74521710
        AU3x8506_InitComplete_Error = 74521711
        AU3x8506_PreTest_Error = 74521712
        AU3x8506_Test_Error = 74521713
        AU3x8506_TestComplete_Error = 74521714
        ''' <summary>
        ''' The three check numbers below belong to the private helpers called from Test. A failure
        ''' inside a helper is therefore reported with the helper's number rather than Test's.
        ''' </summary>
        AU3x8506_BottomBorder_Error = 74521715
        AU3x8506_ModifyOtherBorder_Error = 74521716
        AU3x8506_ColorsOK_Error = 74521717
    End Enum

    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit. It is handed to SaveParamDocument in Init and read
    ''' back by both restore calls in TestComplete, so PreInit must have run for those calls to have
    ''' anything to restore.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, read by InitComplete, passed to the PreTest checks and read by Test and
    ''' ModifyOtherBorder. The Finally in Test sets it back to Nothing, so it holds a document only
    ''' between Init and the end of Test.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Set at the start of Test to the first row of the first table. ModifyOtherBorder reads it
    ''' through this field rather than a parameter, so it is only meaningful while Test is running.
    ''' </summary>
    Private row1 As Microsoft.Office.Interop.Word.Row = Nothing
    ''' <summary>
    ''' Theme values captured in InitComplete right after the working copy is prepared. PreTest
    ''' compares them with the current theme to detect a change.
    ''' </summary>
    Private initThemeProperties As Array

#End Region
#Region "Assigned Unit Attributes Definition"

    ''' <summary>
    ''' The unit reports Guid.Empty as its identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view over pioPaths. The getter casts the stored value to Component.Paths, and the
    ''' setter stores whatever it is given.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Public Method"

    ''' <summary>
    ''' Dans cette fonction seul les ressources peuvent être utilisées car les autres objets ne sont pas prêts
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Opening trace entry. Every Return and Throw below is preceded by a matching FinTrace so
        ' each entry is closed once.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' --------------------------------------------------------------
            ' Vérification de la version de l'application courante. 
            ' Si elle ne correspond pas à la version d'un poste client
            ' on arrête tout.
            ' --------------------------------------------------------------
            Dim ready As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A failed application check returns at once. The folder is then not emptied, the
            ' common tasks do not run and userParameters stays unset.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Vide les dossiers de l'unité fonctionnelle
            ' --------------------------------------------------------------
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' --------------------------------------------------------------
            ' Activation de l'application  
            ' Récupération des informations du système
            ' Tue les instances posant problèmes
            ' Ferme tous les documents si l'application était déjà ouverte
            ' --------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' --------------------------------------------------------------
            ' On mémorise les paramètres utilisateur
            ' --------------------------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions already of this type already carry an error number, so they are rethrown
            ' with Throw to keep it and the original stack.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the phase-specific number and logged before it
            ' is thrown, so the caller always sees a WindowsApplicationException.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class supplies the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Préparation du cahier d'exercice et ouverture du fichier
    ''' </summary>
    ''' <returns>Un etat <see cref="AssignedUnit_ReadyState.EnuReadyState" /></returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' fi is declared outside the Try so the Finally block can clear it on both the success and
        ' the failure path.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As FileInfos
        Try
            ' ------------------------------------------------------------------
            ' Copie du document (depart et fini)
            ' ------------------------------------------------------------------
            Dim fosInfos As New FolderInfos
            ' One file is copied from the source folder into the working folder. The source and
            ' destination names come from the File_SourceName_1 and File_DestinationName_1
            ' resources.
            fosInfos.SourceFolder = Paths.SourceFilePath
            fosInfos.DestinationFolder = Paths.WorkingFolder(Resources)
            ' The same File_DestinationName_1 resource is used again to open the copy below and to
            ' locate it in PreTest, so all three must agree.
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fosInfos.FileInfosList.Add(fi)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fosInfos)

            ' The copy in the working folder is opened, not the source file, so the source stays
            ' unchanged. The result is kept in the document field for the later phases.
            document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' The document is activated before the view, parameter and final tasks run.
            document.Activate()

            ' --------------------------------------------------------------
            ' Affichage en mode normal.
            ' Ajout d'un en-tête, pied de page...
            ' --------------------------------------------------------------
            My.Component.Init.ManageInitialView(Paths)

            ' --------------------------------------------------------------
            ' Enregistrement des paramètres du document
            ' --------------------------------------------------------------
            My.Component.Init.SaveParamDocument(userParameters)

            ' --------------------------------------------------------------
            ' Dernières opérations, pour la préparation du cahier d'exercice
            ' --------------------------------------------------------------
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs whether Init succeeds or throws.
            fi = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only when every step above completed without an exception.
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Created before the trace starts and outside the Try, so an error in its constructor is
        ' not wrapped with the InitComplete error number.
        Dim office As New Tools.OfficeTheme


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' The OfficeTheme default member turns the document's current theme into an Array,
            ' which is kept for the comparison in PreTest. If Init did not set document, this line
            ' fails and the error is wrapped as InitComplete_Error.
            initThemeProperties = office(document.DocumentTheme)
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Each check below returns a ReadyState. The first one that is not Ok is returned straight
    ''' away, so the later checks are skipped and Test should not be reached with a document in a
    ''' bad state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' --------------------------------------------------------------
            ' Ouverture du fichier du stagiaire 
            ' Vérification du document
            ' Vérification des tables
            ' --------------------------------------------------------------
            Dim ready As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Affichage d'un message d'erreur si l'application
            ' WINWORD n'est pas active
            ' --------------------------------------------------------------
            My.Component.ApplicationManager.Activate()

            ' --------------------------------------------------------------
            ' Récupération d'un objet "Document" grâce au nom du document
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Vérifie que la fenêtre du document est active
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.IsDocumentActive(Resources, document)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Affichage incorrect
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.ViewIncorrect(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Vérifie que le document ne possède pas de signets
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Vérification de la table
            ' Vérification de la structure (nombre de lignes, colonnes..)
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.structureTableOk(Resources, document, 1, 1, 3, 3, 9)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Thème incorrect
            ' --------------------------------------------------------------
            ready = My.Component.PreTest.isCorrectTheme(Resources, initThemeProperties, document.DocumentTheme)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' All checks returned Ok, so the base class gives the final state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Returns ReadyState Ok whenever grading finishes, including failed answers. Pass or fail is
    ''' carried only by result.Score and result.Message. The three checks run in a fixed order and
    ''' the first failure decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' result is replaced on every call, so the caller never keeps a score from an earlier run.
        result = New Interfaces.AssignedUnit.Result
        Try
            ' row1 must be set before ModifyOtherBorder is called, because that method reads it
            ' from the field.
            row1 = document.Tables(1).Rows(1)

            ' First check. A bottom border that is missing or not 3 pt gives score 0 with the
            ' Html_Response_SRF message, and the other checks are not run.
            If Not (BottomBorder(row1)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Second check. Any unexpected change to the other borders gives score 0 with
            ' Html_Response_B, even when the bottom border is correct.
            If ModifyOtherBorder() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Third check. It is reached only when the borders are correct, and wrong shading
            ' gives score 0 with Html_Response_C.
            If Not (ColorsOK(row1)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Tout est fait correctement, quelque soit le nombre d'essais 
            result.Score = 100
            ' Score 100 is given only when all three checks pass.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Runs on every path, including the early returns above. After Test, document and row1
            ' are Nothing until Init opens the document again.
            document = Nothing
            row1 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete restores settings and closes files in a fixed order. Document parameters are
    ''' restored, the working file is closed, other files are closed, user parameters are restored,
    ''' and the working folders are closed last. A non-Ok state at any checked step ends the
    ''' sequence early.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' --------------------------------------------------------------
            ' Traitements courants
            ' --------------------------------------------------------------
            Dim ready As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            ' When the common tasks do not return Ok, the rest of the restore sequence is skipped.
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' The None state is handled apart from other non-Ok states. Before returning,
                ' files are still closed in the working folder and in the folder given by
                ' Paths(Resources, False). A failure of that close is returned instead of the None
                ' state.
                If ready.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' --------------------------------------------------------------
                    ' Maintenant qu'on a fermé le document, on ferme tous les
                    ' documents ouverts dans les dossiers de l'I.FE.
                    ' --------------------------------------------------------------
                    Dim readyClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If readyClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyClose
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' ------------------------------------------------------------------
            ' On restaure les paramètres du document
            ' ------------------------------------------------------------------
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' ------------------------------------------------------------------
            ' Ferme le fichier de travail
            ' ------------------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' ------------------------------------------------------------------
            ' Fermer tous les documents "Stagiaire" laissés ouverts
            ' Fermer tous les documents Word ouverts dans les répertoires I.FE
            ' ------------------------------------------------------------------
            ready = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' ------------------------------------------------------------------
            ' On remet en place les paramètres utilisateur
            ' ------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' --------------------------------------------------------------
            ' Maintenant qu'on a fermé le document, on ferme tous les
            ' documents ouverts dans les dossiers de l'I.FE.
            ' --------------------------------------------------------------
            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' --------------------------------------------------------------
            ' Dernières tâches communes
            ' --------------------------------------------------------------
            ready = My.Component.TestComplete.FinalTasks(Resources)
            If ready.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True only when the row's bottom border has a line style and a width of exactly 3 pt.
    ''' The parameter holds a Row object, not a number.
    ''' </summary>
    Private Function BottomBorder(ByVal rowNumber As Microsoft.Office.Interop.Word.Row) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "BottomBorder")
        Try
            If CType(rowNumber.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderBottom).LineStyle, Microsoft.Office.Interop.Word _
                .WdLineStyle) = Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleNone OrElse CType(rowNumber.Borders(Microsoft.Office.Interop.Word.WdBorderType _
                .wdBorderBottom).LineWidth, Microsoft.Office.Interop.Word.WdLineWidth) <> Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth300pt Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder", "False")
                Return False
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder", "True")
            Return True

        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction BottomBorder du point : " & _
                Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_BottomBorder_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "BottomBorder")
            Throw wae
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any border other than row 1's bottom border differs from the expected
    ''' layout. The expected layout is left and right borders of 0.5 pt with no diagonals on every
    ''' row; row 1 has a 0.5 pt top and no inner vertical line; rows 2 and 3 have a 0.5 pt bottom
    ''' and a single inner vertical line. It reads row1 from the field set in Test.
    ''' </summary>
    Private Function ModifyOtherBorder() As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifyOtherBorder")
        ' Declared outside the Try so the Finally can clear them whichever way the method exits.
        Dim row2, row3 As Microsoft.Office.Interop.Word.Row
        Try
            ' ------------------------------------------------------------------
            ' si la fusion de cellule est faite dans le mauvais sens,
            ' l'utilisateur aura modifie une autre bordure.
            ' obligatoirement la premiere ligne est passe de 3 cellules à une celule apres la fusion
            ' ------------------------------------------------------------------
            For Each row As Microsoft.Office.Interop.Word.Row In document.Tables(1).Rows
                ' Or evaluates all four conditions for every row. The first row that fails any of
                ' them returns True, so the row-specific checks below run only when every row
                ' passes. For example, a row whose right border is 1.5 pt returns True right here.
                If Not (row.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderLeft).LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth050pt) Or _
                    Not (row.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderRight).LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth050pt) Or _
                    CType(row.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderDiagonalDown).LineStyle, Microsoft.Office.Interop.Word.WdLineStyle) <> Microsoft.Office.Interop.Word _
                    .WdLineStyle.wdLineStyleNone Or CType(row.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderDiagonalUp).LineStyle, Microsoft.Office.Interop.Word _
                    .WdLineStyle) <> Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleNone Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyOtherBorder", "True")
                    Return True
                End If
            Next

            ' Rows 2 and 3 must exist here. Word raises an error for a missing row index, and that
            ' error is wrapped with the ModifyOtherBorder number.
            row2 = document.Tables(1).Rows(2)
            row3 = document.Tables(1).Rows(3)
            ' Row 1 must still have a 0.5 pt top border and no inner vertical line, while rows 2
            ' and 3 must keep their 0.5 pt bottom borders and single inner vertical lines. For
            ' example, if row 2's inner line style is none, that condition fails and the method
            ' returns True.
            If Not (row1.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderTop).LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth050pt) Or (CType(row1.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderVertical _
            ).LineStyle, Microsoft.Office.Interop.Word.WdLineStyle) <> Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleNone) Or _
            Not (row2.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderBottom).LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth050pt) Or _
            Not (row2.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderVertical).LineStyle = Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleSingle) Or _
            Not (row3.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderBottom).LineWidth = Microsoft.Office.Interop.Word.WdLineWidth.wdLineWidth050pt) Or _
            Not (row3.Borders(Microsoft.Office.Interop.Word.WdBorderType.wdBorderVertical).LineStyle = Microsoft.Office.Interop.Word.WdLineStyle.wdLineStyleSingle) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyOtherBorder", "True")
                Return True
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyOtherBorder", "False")
            ' False means no other border was changed, which lets Test go on to the colour check.
            Return False
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyOtherBorder")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TopBorder du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_ModifyOtherBorder_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyOtherBorder")
            Throw wae
        Finally
            row2 = Nothing
            row3 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the row's shading has the automatic foreground pattern colour and a
    ''' background pattern colour equal to exactly 6299648.
    ''' </summary>
    Private Function ColorsOK(ByVal rowNumber As Microsoft.Office.Interop.Word.Row) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ColorsOK")
        Try
            ' Both colours are converted with CInt and compared as integers, and Or reads both
            ' properties each time. For example, a row whose background is automatic fails the
            ' second comparison, so the method returns False.
            If CInt(rowNumber.Shading.ForegroundPatternColor) <> Microsoft.Office.Interop.Word.WdColor.wdColorAutomatic Or CInt(rowNumber.Shading.BackgroundPatternColor) _
              <> 6299648 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK", "False")
                ' Test turns this False into score 0 with the Html_Response_C message.
                Return False
            End If
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK", "True")
            Return True
        Catch wex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK")
            Throw
        Catch ex As Exception
            ' Other errors raised while reading the shading are wrapped with the ColorsOK number,
            ' which keeps them separate from failures in Test itself.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ColorsOK du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8506_ColorsOK_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ColorsOK")
            Throw wae
        End Try
    End Function

#End Region


End Class
