#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

#End Region

Friend Class AU3x6512
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Saved in PreInit, handed to Init, and restored in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Opened in Init, read by PreTest and Test, and set to Nothing when Test ends.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ' Valeurs initiales du tableau
    Private initialValuesTable As Global.System.Collections.Generic.List(Of String) = New Global.System.Collections.Generic.List(Of String)

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths with the Word component's Paths type, stored in the base field
    ''' pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Global.TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Global.TelbeFen.Mediaplus.Components.Office.V2013.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overrides"

    Public Overrides Function PreInit() As ReadyState

        Dim commonTaskInitResult As ReadyState

        ' Every return and throw path calls FinTrace first, so each DebutTrace has a matching end
        ' trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Tâches communes pour valider environnement
            commonTaskInitResult = My.Component.PreInit.IsValidApplication(Resources)
            ' Lecture du ReadyState
            If Not commonTaskInitResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return commonTaskInitResult
            End If

            ' Vider les répertoires Jalralor
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            ' Tâches par défaut
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' Sauvegarde des paramètres utilisateur (spécifique pour chaque office)
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException is rethrown as is, so the ErrorNumber it already
            ' carries is kept. Any other exception is wrapped with this phase's number.
            Throw

        Catch ex As Exception
            Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw ErrorFunctional
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState

        ' Init copies under File_DestinationName_1 and opens that same name. PreTest looks the
        ' document up by the same key, so the copy and both lookups always use the same file name.
        Dim FileInfos As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FolderInfos As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Try
                ' Créer un object SourceFolder/DestinationFolder contenant les informations du fichier à copier 
                FolderInfos = New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
                FolderInfos.SourceFolder = Paths.SourceFilePath
                FolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

                ' Créer un object SourceFile/DestinationFile contenant les informations du fichier à copier
                '   Le fichier source est un objet FileInfos contenant un nom de fichier (SourceFileName) et un chemin (SourceFolder)
                '   Le fichier de destination est un objet FileInfos contenant un nom de fichier (DestinationFileName) et un chemin (DestinationFolder)
                FileInfos = New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(DirectCast(Resources, V1.ResourceManager).GetStringValue("File_SourceName_1"),
                                                     DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1"))

                ' Ajout des informations du fichier (Source File et Destination File) à l'objet FolderInfos
                FolderInfos.FileInfosList.Add(FileInfos)

                ' Copier des fichiers (répertoire data -> répertoire des travaux)
                Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

                ' Ouverture du document Word
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")))

                ' On fait de ce document le document actif
                document.Activate()

                ' Pour chaque office, il est essentiel de positionner la vue du document de travail dans le sens de lecture
                My.Component.Init.ManageInitialView(Paths)

                ' Stocker les paramètres de traitement imposés par l'application Office
                My.Component.Init.SaveParamDocument(userParameters)

                ' Tâches par défaut à la fin de la phase d'initialisation
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch exception As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw

            Catch ex As Exception
                Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_Init_Error
                System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

                Throw ErrorFunctional
            End Try

        Finally
            ' Only the local copy descriptors are cleared here. The opened document stays
            ' referenced for the later phases.
            FolderInfos = Nothing
            FileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Sauvegarde des valeurs initiales des cellules
            For r As Integer = 2 To 6
                ' The baseline includes each cell's end-of-cell mark. Entries are only appended
                ' and the list is never cleared, so it holds exactly five values only when
                ' InitComplete runs once per instance.
                initialValuesTable.Add(document.Tables(1).Rows(r).Cells(2).Range.Text)
            Next
        Catch exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception
            Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw ErrorFunctional
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState

        Dim valuesTable As List(Of String) = New List(Of String)()
        Dim commonTaskTestResult As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Each check returns its own non-Ok ReadyState at once, so a later check runs only
            ' after every earlier one passed. The value check comes after the structure check
            ' because it indexes rows 2 to 6 of table 1.
            commonTaskTestResult = My.Component.PreTest.CommonTasks(Resources, False)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Récupérer l'objet document de travail
            commonTaskTestResult = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, DirectCast(Resources, V1.ResourceManager).GetStringValue("File_DestinationName_1")), Paths)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Test si le document travail est bien celui qui est ouvert
            commonTaskTestResult = My.Component.PreTest.IsDocumentActive(Resources, document)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Test si la vue du document est correcte par rapport à la guidelines
            commonTaskTestResult = My.Component.PreTest.ViewIncorrect(Resources)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Vérifier si les marques-signets sont toujours présents
            commonTaskTestResult = My.Component.PreTest.BookmarkExists(Resources, document, "e01", "s01")
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Test si la structure du tableau a été modifiée
            commonTaskTestResult = My.Component.PreTest.structureTableOk(Resources, document, 2, 1, 2, 7, 14)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

            ' Test si les valeurs du tableau ont été modifiées
            For r As Integer = 2 To 6
                ' Rows 2 to 6 are read the same way as in InitComplete, end-of-cell marks
                ' included, so the comparison is like for like. Row 7 is left out because the
                ' learner is expected to change it.
                valuesTable.Add(document.Tables(1).Rows(r).Cells(2).Range.Text)
            Next
            commonTaskTestResult = My.Component.PreTest.valuesTableOk(Resources, initialValuesTable, valuesTable, False)
            ' Lecture du ReadyState
            If Not commonTaskTestResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return commonTaskTestResult
            End If

        Catch exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception
            Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw ErrorFunctional
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' Scores the total cell of table 1 (row 7, column 2). The Finally block drops the document
    ''' reference on every exit, early returns included.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim IsShowFieldCode As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Création de l'objet résultat (objet servant à la remontée des informations pour l'enregistrement en base de la note au test)
        result = New Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            ' Vérifier si les valeurs formules sont préservées
            If document.Tables(1).Columns(2).Cells(7).Range.Characters.Count = 1 Then
                ' La ligne de code n'est pas présente
                ' Constituée le rapport - Résultat
                result.Score = 0
                ' Response A is given when the total cell is empty.
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                ' A wrong answer still returns Ok. The ReadyState reports that grading ran, and
                ' the score and message are carried by result.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Test s'il s'agit bien d'un champ
            If document.Tables(1).Columns(2).Cells(7).Range.Fields.Count <> 1 Then
                ' La ligne de code n'est pas un champ formule
                ' Constituée le rapport - Résultat
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The learner's ShowCodes setting is saved before it is changed, and every exit below
            ' restores it. The exits for an empty cell or a wrong field count return before this
            ' line, so they leave ShowCodes untouched.
            IsShowFieldCode = document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes
            ' With field codes shown, the cell text starts with the field-begin character
            ' (Chr(19)) and usually a space before the code. Trimming both lets a formula field
            ' pass. For example, Chr(19) & " =SUM(ABOVE) " trims to "=SUM(ABOVE) ", which starts
            ' with "=".
            document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = True

            ' Vérifier si la valeur formule a bien été modifier
            If Not document.Tables(1).Columns(2).Cells(7).Range.Text.TrimStart(Convert.ToChar(19), Convert.ToChar(32)).StartsWith("=") Then
                ' La ligne de code n'est pas présente
                ' Constituée le rapport - Résultat
                result.Score = 0
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_B")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = IsShowFieldCode

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' With codes hidden, the cell text carries the field's stored result followed by the
            ' end-of-cell mark Chr(13) & Chr(7). The field is never updated here, so a result the
            ' learner did not refresh counts as it stands. The comparison with "66670" is exact:
            ' "66 670" or "66,670" fails.
            document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = False

            ' Vérifier si la valeur a bien été mise à jour
            If document.Tables(1).Columns(2).Cells(7).Range.Text.TrimEnd(Convert.ToChar(13), Convert.ToChar(7)) <> "66670" Then
                ' La ligne de code n'est pas présente
                ' Constituée le rapport - Résultat
                result.Score = 0
                ' Response C is given when the field is a formula but its shown result is not
                ' 66670.
                result.Message = DirectCast(Resources, V1.ResourceManager).GetStringValue("Html_Response_C")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = IsShowFieldCode

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Constituée le rapport - Résultat
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            ' The full score is given only after the field check, the "=" check and the result
            ' check have all passed.
            document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = IsShowFieldCode

        Catch exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception
            Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw ErrorFunctional

        Finally
            ' Libération de l'objet document de travail
            document = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Document settings are restored while the working file is still open, and the user
            ' settings are restored only after the other related files are closed.
            Dim taskResult As ReadyState = Nothing

            ' Tâches communes pour fermer les fichiers
            taskResult = My.Component.TestComplete.CommonTasks(Resources, False)
            ' Lecture du ReadyState
            If Not taskResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                ' Si le fichier est présent et ouvert, le fermer
                If taskResult.ReadyState = ReadyState.EnuReadyState.None Then
                    ' Fermer les fichiers Office ouverts dans les répertoires Jalralor et AU
                    Dim iResult As ReadyState

                    ' Only a Failure state forces every file in the working folder and the second
                    ' folder shut. Other non-Ok states are returned without closing anything.
                    ' After a successful close, the original taskResult is still returned.
                    iResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    ' Lecture du ReadyState
                    If Not iResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return iResult
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return taskResult
            End If

            ' Reprendre les paramètres de traitement imposés par l'application Office
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Fermer les autres fichiers en relation avec le traitement
            taskResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Lecture du ReadyState
            If Not taskResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return taskResult
            End If

            ' Reprendre les paramètres utilisateur (les valeurs avant le traitement)
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This sweep runs after the user settings are restored and closes anything still open
            ' in either folder before the final tasks.
            taskResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' Lecture du ReadyState
            If Not taskResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return taskResult
            End If

            ' Tâches par défaut en fin de traitement
            taskResult = My.Component.TestComplete.FinalTasks(Resources)
            ' Lecture du ReadyState
            If Not taskResult.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return taskResult
            End If


        Catch exception As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception
            Dim ErrorFunctional As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ErrorFunctional.ErrorNumber = enuExceptionNumber.AU3x6512_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ErrorFunctional.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw ErrorFunctional
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' There is one number per phase, so a logged error shows which phase wrapped it. The values
    ''' must stay distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6512_PreInit_Error = 22372491
        AU3x6512_Init_Error = 22372492
        AU3x6512_InitComplete_Error = 22372493
        AU3x6512_PreTest_Error = 22372494
        AU3x6512_Test_Error = 22372495
        AU3x6512_TestComplete_Error = 22372496
    End Enum

#End Region

End Class
