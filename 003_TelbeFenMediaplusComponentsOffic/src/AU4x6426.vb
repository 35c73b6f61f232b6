''' <summary>
''' Graded step for the picture and text box exercise. InitComplete stores the starting
''' positions of both shapes in fields of this instance, and Test compares against them, so both
''' phases must run on the same object. The fields stay 0 until InitComplete has run.
''' </summary>
Friend Class AU4x6426
    Inherits AssignedUnitModel

#Region "Variables"
    'Instance de la classe de gestion des paramètres utilisateur.
    Private userParameters As Tools.UserParameters
    'Instance de la classe de gestion des classeurs
    Private workbookManager As New Tools.WorkbookManager
    'Variable contenant la position gauche de la forme
    Private leftPositionPicture As Single
    'Variable contenant la position haut de la forme
    Private topPositionPicture As Single
    'Variable contenant la position gauche de la forme
    Private leftPositionTextBox As Single
    'Variable contenant la position haut de la forme
    Private topPositionTextBox As Single
#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Enumération des numéros d’exceptions localisées dans cette classe.
    ''' (ID de travail = 12360714, 12360715, 12360716, 12360717, 12360718, 12360719, 
    ''' Intervalle [12360714; 12360730])
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Erreur de la phase d'initialisation de la classe
        ''' </summary>
        AU4x6426_PreInit_Error = 12360714
        ''' <summary>
        ''' Erreur de la phase d'init de la classe
        ''' </summary>
        AU4x6426_Init_Error = 12360715
        ''' <summary>
        ''' Erreur de la phase d'initcomplete de la classe
        ''' </summary>
        AU4x6426_InitComplete_Error = 12360716
        ''' <summary>
        ''' Erreur de la phase d'initpretest de la classe
        ''' </summary>
        AU4x6426_PreTest_Error = 12360717
        ''' <summary>
        ''' Erreur de la phase d'inittest de la classe
        ''' </summary>
        AU4x6426_Test_Error = 12360718
        ''' <summary>
        ''' Erreur de la phase d'inittestcomplete de la classe
        ''' </summary>
        AU4x6426_TestComplete_Error = 12360719
    End Enum
#End Region

#Region "Properties"

#Region "IAssignedUnitGuid Implementation"

    ''' <summary>
    ''' Identifiant de l'unité assignée
    ''' </summary>
    ''' <returns>Guid</returns>
    ''' <remarks>Guid</remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            'Guid provenant des conventions de qualifaction
            Dim guidAu As New Guid()
            Return guidAu
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Récupère ou défini la propriété CheminFichier
    ''' </summary>
    ''' <value>Component.Paths</value>
    ''' <returns>Classe de gestion des chemins d'accès source</returns>
    ''' <remarks>Paths</remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methodes"

#Region "IAssignedUnit Implementation"

    ''' <summary>
    ''' Pré-initialisation de la classe
    ''' </summary>
    ''' <returns>Un état de disponibilité</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            'On test si l'application sur laquelle l'unité est exécuter est valide, si non 
            'la méthode retourne un état NonReady.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = V2013.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)

            ' Returning here skips CommonTasks and SaveUserParameters, so userParameters stays
            ' Nothing for this instance.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            'Exécution des tâches communes à toutes ou à plusieurs unités
            'applicative de le plate forme
            'record le nom de l'application
            Dim AppName As String = Resources.ApplicationProcessName
            'Desactivation des popups lors de l'ouverture d'un classeur 
            V2013.Excel.AssignedUnits.My.Component.Preinit.CommonTasks(appName)
            'Sauvegarde des réglages de l'utilisateur pour ne pas modifier la config
            userParameters = V2013.Excel.AssignedUnits.My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its own ErrorNumber
            ' survives. Any other exception is wrapped with this phase's number from the
            ' enumeration.
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its details remain in the
            ' traced text.
            Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_PreInit_Error
            'On trace l'erreur
            Trace.TraceError("Error : " & wAppEx.ToString)

            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw wAppEx
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when every step above succeeded. The base class decides the final
        ' state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>Un état de disponibilité</returns>
    ''' <remarks>
    ''' - Copie fichier source dans le dossier de travail user
    ''' - Ouverture du fichier de travail 
    ''' </remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim currentFolder As Client.Plugin.Base.Component.FolderInfos
        Dim currentFile As Client.Plugin.Base.Component.FileInfos
        ' Starts as Nothing so the Finally block can clear it even when Open throws.
        Dim wbAmorce As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            'Initialisation de la classe folder info
            currentFolder = New Client.Plugin.Base.Component.FolderInfos
            'Initialisation du dossier Source
            currentFolder.SourceFolder = Paths.SourceFilePath
            'Initialisation du dossier de destination
            currentFolder.DestinationFolder = Paths(Resources)
            'Initialisation de la classe File info
            currentFile = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                                     Resources.GetStringValue("File_DestinationName_1"))
            'Ajout du fichier à la collection de fichier
            currentFolder.FileInfosList.Add(currentFile)

            '**************************
            'FILECOPY FICHIER DE TRAVAIL
            '**************************

            'Copie dans le dossier de travail du fichier de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(currentFolder)

            '*************************
            'ouverture  FICHIER DE TRAVAIL
            '*************************
            'ouverture du fichier de travail
            wbAmorce = V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this the ActiveWorkbook. InitComplete and Test read the
            ' workbook through ActiveWorkbook rather than by path, so they depend on this
            ' call.
            wbAmorce.Activate()

            'Affiche , l'application d'office en pleine ecran
            If wbAmorce IsNot Nothing Then
                ' Runs after Activate on the same object, so the window maximized is the one
                ' showing the working file.
                V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '*************
            'FINAL TASKS
            '*************

            'Fermeture des fichiers Template, GABARIT, EXEMPLE et AMORCE
            V2013.Excel.AssignedUnits.My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_Init_Error
            'On trace l'erreur
            Trace.TraceError("Error : " & wAppEx.ToString)
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wAppEx
        Finally
            ' Clearing these references does not close the workbook. It stays open in Excel
            ' for the later phases.
            wbAmorce = Nothing
            currentFile = Nothing
            currentFolder = Nothing
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Reached only after the file copy, the open and the final tasks all succeeded.
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Initialisation complète de la classe
    ''' </summary>
    ''' <returns>Un état de disponibilité</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        'Déclaration des variables objets 
        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wsSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' A single variable is reused for every shape in the loop. After the loop it only
        ' points at the last shape.
        Dim shprep As Microsoft.Office.Interop.Excel.Shape = Nothing
        'déclaration des varaibles nom de forme
        Dim pictureName As String = String.Empty
        Dim TextBoxName As String = String.Empty
        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' This outer block has only a Finally. Tracing and wrapping happen in the inner Catch
        ' blocks, so errors reach the caller after the Excel references are cleared.
        Try
            'recuperation de l'objet classeur
            wbWorkBook = V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The comment on K9, the active cell G2, the sheet count and names and the shape
            ' list are all recorded here before the save. PreTest checks the learner's file
            ' against these values, so this phase must finish before PreTest runs. The
            ' workbook is saved at the end so the file holds the prepared comment and active
            ' cell.
            Try
                'Ajout des celulles avec commentaires  à la collection
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
                'Comment conditions d'utilisation 1 : test le commentaire de la cellule
                V2013.Excel.AssignedUnits.My.Component.InitComplete.CreateComment(Resources, wbWorkBook, workbookManager.CommentCells)

                'Ajout des celulles activées  à la collection
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
                'Condition d'utilisation 1 : la cellule doit etre acitvée
                V2013.Excel.AssignedUnits.My.Component.InitComplete.ActiveCell(Resources, wbWorkBook, workbookManager.ActiveCells)

                'Enregistre le nombre de feuilles du classeur 
                workbookManager.SheetsCount = wbWorkbook.Sheets.Count
                'Enregistre le nom de les feuilles du classeur 
                For cptFeuil As Integer = 1 To wbWorkbook.Sheets.Count
                    ' Names are stored in sheet order, and IsSheetsNameOK receives this list
                    ' to compare against the workbook.
                    workbookManager.SheetsNames.Add(CType(wbWorkbook.Sheets(cptFeuil), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next

                'recuperation feuille active
                wsSheet = wbWorkbook.Sheets(1)

                ' Only sheet 1 is scanned, matching the sheet index used by IsShapeOK and
                ' Test. If the sheet holds several pictures or text boxes, the last one of
                ' each type wins. If a type is absent, its name stays empty and its positions
                ' stay 0, and that empty name is still added to the shape list.
                For RepSheet As Integer = 1 To wsSheet.Shapes.Count
                    'recuperation des shape
                    shprep = wsSheet.Shapes.Item(RepSheet)

                    If shprep.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                        'Enregistre dans une variable le nom de la picture shape
                        pictureName = shprep.Name.ToString()
                        'Enregistre dans une variable la position à gauche de la picture shape
                        leftPositionPicture = shprep.Left
                        'Enregistre dans une variable la position en top de la picture shape
                        topPositionPicture = shprep.Top
                    End If

                    If shprep.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        'Enregistre dans une variable le nom de la textbox
                        TextBoxName = shprep.Name.ToString()
                        'Enregistre dans une variable la position à gauche de la textbox
                        leftPositionTextBox = shprep.Left
                        'Enregistre dans une variable la position en top de la textbox
                        topPositionTextBox = shprep.Top
                    End If

                Next

                'ajout de la shape dans la collection
                workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(pictureName, Microsoft.Office.Core.MsoShapeType.msoPicture))
                'ajout de la shape dans la collection
                workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(TextBoxName, Microsoft.Office.Core.MsoShapeType.msoTextBox))

                'Enregistrement du classeur
                V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As Common.Exceptions.WindowsApplicationException
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw
            Catch ex As Exception
                Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                    "Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
                wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_InitComplete_Error
                'On trace l'erreur
                Trace.TraceError("Error : " & wAppEx.ToString)
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Throw wAppEx
            End Try


        Finally
            wbWorkBook = Nothing
            wsSheet = Nothing
            shprep = Nothing
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Reached only after every recording step and the save succeeded.
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Pré-test de la classe
    ''' </summary>
    ''' <returns>Un état de disponibilité</returns>
    ''' <remarks>Début de la phase de test générale
    ''' Verification :
    '''  - Tache commune 
    '''  - Edit mode
    '''  - Ouverture du classeur 
    '''  -classeur non masqué 
    '''  -sheets du classeur non active 
    '''  -nombre de sheets  du classeur
    '''  -nom des sheets 
    '''  -verification des cellules et leurs commentaires associés
    '''  -verification des formes presentes dans le  classeur 
    ''' </remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        'déclaration des variables objets 
        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'déclaration des varaibles de rediriction
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Each check returns the first non-Ready state it meets, so the order sets which
        ' message the learner sees. Checks that take wbWorkBook must stay after GetWorkBook.
        Try
            '*****************
            'TACHE COMMUNE
            '*****************
            'Exécution des tâches communes à toutes ou à plusieurs unités
            'applicative de le plate forme
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            'test de la valeur de retour de la tache commune.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '*****************
            'Appel la FENETRE APPLICATION EXCEL
            '*****************
            V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            '*****************
            'mode edition ou d'aperu après bouton pré test
            '*****************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            ' The edit mode check comes after the Excel window is activated, so it examines
            ' the window the learner is working in.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '*****************
            'OUVERTURE DU CLASSEUR
            '*****************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Resources, wbWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' wbWorkBook starts as Nothing and is passed to every later check. This call must
            ' therefore come before them.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'CLASSEUR MASQUÉ
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'FEUILLE INACTIVE DU CLASSEUR
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Resources, wbWorkBook)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'NOMBRE DE FEUILLE DU CLASSEUR
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Resources, wbWorkBook, workbookManager.SheetsCount)
            ' Uses the count captured in InitComplete. On an instance where InitComplete did
            ' not run, this value is 0.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'NOM DES FEUILLES DU CLASSEUR
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Resources, wbWorkBook, workbookManager.SheetsNames)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'CONTENU DU COMMENTAIRE  LA CELLULE EST BIEN REMPLIE AVEC LA CONSIGNE
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Resources, wbWorkBook, workbookManager.CommentCells)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '****************************************************
            'LES DIFFERENTES SHAPES PRESENTES DANS CHAQUE SHEETS
            '****************************************************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsShapeOK(Resources, wbWorkBook, 1, workbookManager.Shape)
            ' Sheet index 1 is the same sheet that InitComplete scanned and Test reads.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                  "Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_PreTest_Error
            'On trace l'erreur
            Trace.TraceError("Error : " & wAppEx.ToString)
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wAppEx
        Finally
            'desaffectation des variables
            wbWorkBook = Nothing
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when every check above returned Ready.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test de la classe
    ''' </summary>
    ''' <param name="result">Contient le résultat du test</param>
    ''' <returns>Un état de disponibilité</returns>
    ''' <remarks>
    ''' - Position des formes  dans la feuille 1 du classeur ouvert 
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        'déclaration des varaibles objets
        Dim wbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Starts as Nothing so the Finally block can clear it even when an early lookup
        ' throws.
        Dim wsSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' The shape list was filled picture first and text box second in InitComplete. Index 0
        ' is therefore the picture and index 1 the text box, and reordering those adds would
        ' swap the two lookups.
        Dim shpPicture As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim shpTextBox As Microsoft.Office.Interop.Excel.Shape = Nothing
        'Initialisation de la classe Result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A shape renamed or deleted by the learner makes the Item lookup throw. That failure
        ' comes out as an error carrying the Test number, not as a score of 0.
        Try
            '*****************
            'RECUPERATION DU CLASSEUR
            '*****************
            wbWorkBook = V2013.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook


            '*****************
            'SELECTION DE LA FEUILLE NUMERO UN DU CLASSEUR
            '*****************
            wsSheet = wbWorkBook.Sheets(1)

            '*****************
            'RECUPERATION DE LA FORME PICTURE
            '*****************
            shpPicture = wsSheet.Shapes.Item(workbookManager.Shape(0).Key)

            '*****************
            'RECUPERATION DE LA FORME TEXTEBOX
            '*****************
            shpTextBox = wsSheet.Shapes.Item(workbookManager.Shape(1).Key)


            '*****************
            'verifie si la position des formes est conservée
            '*****************
            If shpPicture.Left <> leftPositionPicture Or shpPicture.Top <> topPositionPicture _
                    Or shpTextBox.Left <> leftPositionTextBox Or shpTextBox.Top <> topPositionTextBox Then
                'Le résultat est mis à non non pris en compte (0)
                result.Score = 0
                'Le message est rempli par la réponse pour la dévalidation que l'utilisation à mis sur le document 
                result.Message = Resources.GetStringValue("Html_Response_B")
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                ' Reached when any of the four coordinates differs from the value recorded in
                ' InitComplete. The comparison is exact on Single with no tolerance, so a
                ' picture recorded at Left 48 and now at 48.75 already scores 0. Ready is
                ' still returned because a wrong answer is a score, not a platform failure.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '*****************
            'verifie si la tetxbox n'est pas derrière la picture
            '*****************
            If shpTextBox.ZOrderPosition < shpPicture.ZOrderPosition Then
                'Le résultat est mis à non non pris en compte (0)
                result.Score = 0
                'Le message est rempli par la réponse pour la dévalidation que l'utilisation à mis sur le document 
                result.Message = Resources.GetStringValue("Html_Response_A")
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' Reached only when all positions matched. ZOrderPosition grows toward the
                ' front, so a picture at 2 and a text box at 1 means the text box is behind
                ' and the attempt fails. Positions are checked first, so a learner who both
                ' moved and reordered the shapes gets Html_Response_B, never Html_Response_A.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '*********
            'RESULTAT TEST EXERCICE
            '*********
            'Le résultat est mis à 100% validé
            result.Score = 100
            'Le message est rempli par le résultat de la tache pour la dévalidation que l'utilisation à mis sur le document 
            result.Message = Resources.HtmlWellDone


        Catch ex As Common.Exceptions.WindowsApplicationException
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            ' Kept unwrapped for the same reason as in PreInit, so an inner error number is
            ' not replaced by the Test number.
            Throw
        Catch ex As Exception
            Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                  "Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_Test_Error
            'On trace l'erreur
            Trace.TraceError("Error : " & wAppEx.ToString)
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wAppEx
        Finally
            'Libération des variables
            wbWorkBook = Nothing
            wsSheet = Nothing
            shpPicture = Nothing
            shpTextBox = Nothing
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        '*********
        'retournner une reponse valide
        '*********
        ' Validation de la classe lorsque l'utilisateur as répondu aux questions .
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Test complet de la classe
    ''' </summary>
    ''' <returns>Un état de disponibilité</returns>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        'déclaration des varaibles de rediriction
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState


        'On trace le début de la méthode
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            '*****************
            'TACHE COMMUNE
            '*****************
            'Exécution des tâches communes à toutes ou à plusieurs unités
            'applicative de le plate forme
            readyState = V2013.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)
            'test de l'editmode
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Teste de l'état de disponibilité
                If (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    'Fermeture de touts les fichiers dans le répertoire SOURCE,TEMPLATE,GABARIT et EXEMPLE
                    Dim ReadyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = V2013.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' readyState2 and ReadyState2 are the same local, since Visual Basic names
                    ' are not case sensitive. Files in the working and template folders are
                    ' closed only when the common tasks report NotReady. Any other non-Ready
                    ' state is returned with the files left open.
                    If (readyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        'On trace la fin de la méthode
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return ReadyState2
                    End If
                End If
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            '*****************
            'mode edition ou d'aperu après bouton pré test
            '*****************
            readyState = V2013.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            ' The same edit mode check as in PreTest, run again before any file is closed.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If


            '*****************
            'FERMETURE DU FICHIER TRAVAIL
            '*****************
            V2013.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)


            '*****************
            'FERMETURE DES AUTRES FICHIERS
            '*****************
            readyState = V2013.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Runs after the working file is closed, so CloseWorkingFile must stay before it.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                ' Returning here skips RestoreUserParameters and the final folder cleanup
                ' below.
                Return readyState
            End If


            '*****************
            'RECUPERATION DES PARAMETRES DE L'UTILISATEUR
            '*****************
            V2013.Excel.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(userParameters)


            '****************
            'FERMETURE DES FICHIERS TEMPLATE,GABARIT,EXEMPLE et AMORCE
            '****************
            readyState = V2013.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The final cleanup runs after the user settings are restored. A failure here is
            ' returned after the restore has already happened.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On trace la fin de la méthode
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wAppEx As New Common.Exceptions.WindowsApplicationException(
                                                     "Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            wAppEx.ErrorNumber = enuExceptionNumber.AU4x6426_TestComplete_Error
            'On trace l'erreur
            Trace.TraceError("Error : " & wAppEx.ToString)
            'On trace la fin de la méthode
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wAppEx
        End Try

        'On trace la fin de la méthode
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only after the files are closed and the user settings restored.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region

End Class
