' Drives one Word exercise unit through the plugin lifecycle. PreInit validates the application,
' empties the unit's folder and captures the user's settings into userParameters. Init copies two
' resource-named files into the working folder and opens the first one. InitComplete attaches the
' second copy as the mail-merge data source and saves. PreTest runs a chain of readiness checks,
' and TestComplete restores settings and closes files. State passes between phases through the
' userParameters and document fields, so the phases depend on running in order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports WordTools = TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports WordComponent = TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Common.Exceptions
Imports System.IO

''' <summary>
''' Each lifecycle override rethrows WindowsApplicationException unchanged. It wraps any other
''' exception with its own error number, and on success it returns the base class result through
''' MyBase.
''' </summary>
Friend Class AU3x8713
    Inherits AssignedUnits.AssignedUnitModel
#Region "Exceptions"
    ''' <summary>
    ''' Numbers set on wrapped exceptions, one per lifecycle phase plus one for TestMessageState, so
    ''' ErrorNumber alone tells which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        '' Le numero de l'erreur a attribuer se situe entre : 74521988 et 74522987
        ' PreInit   1988 à 1997
        AU3x8713_PreInit_Error = 74521988
        ' Init      1998 à 2007
        AU3x8713_Init_Error = 74521989
        ' InitComplete 2008 à 2017
        AU3x8713_InitComplete_Error = 74521990
        ' PreTest 2018 à 2027
        AU3x8713_PreTest_Error = 74521991
        ' Test 2028 à 2037
        AU3x8713_Test_Error = 74521992
        ' TestComplete 2038 à 2047
        AU3x8713_TestComplete_Error = 74521993
        ' Methodes specifiques 2048 à 2987

        AU3x8713_TestMessageState_Error = 74521994
    End Enum
#End Region

    '================================================================================
    '= Déclaration des enumerations
    '================================================================================
    Private Enum enuMessageState
        ''' <summary>
        ''' Results of TestMessageState. MessageE, MessageF and MessageG are the failure outcomes,
        ''' chosen by which check failed first. Bravo is returned when no operator block returned
        ''' early.
        ''' </summary>
        MessageE = 0
        MessageF = 1
        MessageG = 2
        Bravo = 3
    End Enum
    '================================================================================
    '= Déclaration des constantes
    '= Déclaration des variables
    '================================================================================
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Working copy opened in Init. PreTest passes it to GetDocument, IsDocumentActive,
    ''' BookmarkExists and isMergedDocument, so it is Nothing until Init reaches Open.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    '================================================================================
    '= Déclaration des propriétés et méthodes Get/Set
    '================================================================================
#Region "AssignedUnit Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region
    '================================================================================
    '= Déclaration des propriétés et méthodes Get
    '================================================================================
#Region "Protected methods"
    Protected Property Paths() As WordComponent.Paths
        Get
            ' CType passes Nothing through but throws InvalidCastException if pioPaths holds a
            ' paths object of another type; every phase reads its folders through this property.
            Return CType(pioPaths, WordComponent.Paths)
        End Get
        Set(ByVal value As WordComponent.Paths)
            pioPaths = value
        End Set
    End Property
#End Region
#Region "AssignedUnit Shared methods"
#End Region
#Region "AssignedUnit Methods"
    '================================================================================
    '=  Méthodes de la classe           Attention a complétée avec les methodes de la classe
    '================================================================================
#Region "AssignedUnit Methods"
    ''' <summary>
    ''' Validates first, so an invalid application returns before any folder is emptied or
    ''' userParameters is filled.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreInit")
        Dim oReadyState As ReadyState
        Try
            ' Vérification de la validité de l'Application
            oReadyState = My.Component.PreInit.IsValidApplication(MyClass.Resources)
            ' A non-Ok state is returned as is, skipping the base PreInit, so the caller receives
            ' the validation result itself.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Return oReadyState
            End If

            ' Nettoyage des fichiers dans les repertoires propres au traitement
            FileSystem.EmptyTheFolder(MyClass.Paths(MyClass.Resources, False))

            ' Tache commune
            My.Component.PreInit.CommonTasks(MyClass.Resources.ApplicationProcessName(), MyClass.Resources, Nothing)

            ' Sauvegarde de la clé de registre
            userParameters = My.Component.PreInit.SaveUserParameters(MyClass.Resources)
        Catch myException As WindowsApplicationException
            ' Errors already numbered by a helper keep their original number and stack.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number, keeps the original exception
            ' as its inner cause and is logged before being thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyClass.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_PreInit_Error
            Trace.TraceError(("Error : " + myException.ToString))
            ' erreur 
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")
            Throw myException
        End Try
        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base result becomes this phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies two resource-named file pairs from SourceFilePath to the working folder, opens the
    ''' first copy in Word and keeps it in the document field.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "Init")
        Dim oReadyState As ReadyState
        Dim oFolderInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Try
            oFolderInfos = New FolderInfos
            With oFolderInfos
                .SourceFolder = MyClass.Paths.SourceFilePath
                .DestinationFolder = MyClass.Paths.WorkingFolder(MyClass.Resources)
            End With

            ' Pair 1's destination is the file opened below and rechecked in PreTest; pair 2's
            ' destination is the data source InitComplete attaches, so the keys must stay
            ' consistent across those methods.
            oFileInfos = New FileInfos(MyClass.Resources.GetStringValue("File_SourceName_1"), MyClass.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New FileInfos(MyClass.Resources.GetStringValue("File_SourceName_2"), MyClass.Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Both copies are made in one call before Open, because the opened path is built from
            ' WorkingFile and File_DestinationName_1.
            FileSystem.FileCopy(oFolderInfos)

            ' Activating the opened file makes it the ActiveDocument that InitComplete works on
            ' through the application object rather than the field.
            document = My.Component.ApplicationManager.Application.Documents.Open(FileName:=MyClass.Paths.WorkingFile(MyClass.Resources, MyClass.Resources.GetStringValue("File_DestinationName_1")))
            document.Activate()

            ' Manage initial view
            My.Component.Init.ManageInitialView(MyClass.Paths)
            ' sauvegarde des paramettres du document         
            My.Component.Init.SaveParamDocument(userParameters)
            ' Tache commune
            My.Component.Init.FinalTasks(MyClass.Resources, MyClass.Paths)
        Catch myException As WindowsApplicationException
            ' Closes the trace before rethrowing so each DebutTrace keeps its matching FinTrace.
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_Init_Error
            Trace.TraceError(("Error : " + myException.ToString))
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
            ' erreur 
            Throw myException
        Finally
            ' libération mémoire ...
            oReadyState = Nothing
        End Try
        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "Init")
        ' Reached only after the copy, open and the three common steps all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on ActiveDocument, so it relies on Init having opened and activated the working copy.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWordTools As New WordTools.Common
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "InitComplete")
        Try
            'Removes fields
            '================
            My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
            ' Sets the form-letter main document type first, then attaches the data source on the
            ' next line.
            My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

            ' The data source path is WorkingFolder combined with File_DestinationName_2, the same
            ' destination Init copied the second file to.
            My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(MyClass.Paths.WorkingFolder(MyClass.Resources), MyClass.Resources.GetStringValue("File_DestinationName_2")))
            My.Component.ApplicationManager.Application.ActiveWindow.View.TableGridlines = False

            ' Scrolls one page, then moves the selection to bookmark t01, which PreTest also
            ' requires. A missing bookmark makes GoTo throw, which is wrapped with the
            ' InitComplete number.
            oWordTools.PageScroll(1)
            My.Component.ApplicationManager.Application.Selection.GoTo(What:=Microsoft.Office.Interop.Word.WdGoToItem.wdGoToBookmark, Name:="t01")
            ' Saving keeps the field update and merge setup in the working file that PreTest later
            ' checks.
            My.Component.ApplicationManager.Application.ActiveDocument.Save()
        Catch myException As WindowsApplicationException
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyClass.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_InitComplete_Error
            Trace.TraceError(("Error : " + myException.ToString))
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
            ' erreur 
            Throw myException
        End Try
        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs six checks in a fixed order and returns the first non-Ok state after closing the trace.
    ''' The base PreTest is called only when all six pass.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "PreTest")
        Dim oReadyState As ReadyState
        Try
            ' Tache commune
            oReadyState = My.Component.PreTest.CommonTasks(MyClass.Resources, False)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Brings Word forward before the document-level checks run.
            My.Component.ApplicationManager.Activate()

            ' Receives the stored document together with the working file path, the same path Init
            ' opened.
            oReadyState = My.Component.PreTest.GetDocument(MyClass.Resources, MyClass.document, MyClass.Paths.WorkingFile(MyClass.Resources, MyClass.Resources.GetStringValue("File_DestinationName_1")), MyClass.Paths)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsDocumentActive(MyClass.Resources, MyClass.document)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.ViewIncorrect(MyClass.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Both s01 and t01 must exist; t01 is the bookmark InitComplete moves the selection
            ' to.
            oReadyState = My.Component.PreTest.BookmarkExists(MyClass.Resources, MyClass.document, {"s01", "t01"})
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.isMergedDocument(MyClass.Resources, MyClass.document)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch myException As WindowsApplicationException
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyClass.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_PreTest_Error
            Trace.TraceError(("Error : " + myException.ToString))
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")
            ' erreur 
            Throw myException
        Finally
            ' libération mémoire ...
            oReadyState = Nothing
        End Try
        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cleans up after the test. Settings are restored and files closed in a fixed order, and each
    ''' non-Ok result stops the sequence, leaving later steps undone.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "TestComplete")
        Dim oReadyState As ReadyState
        Try
            ' The flag is reset at the start of every TestComplete, before any cleanup step can
            ' fail.
            handleException = False

            ' Tache commune 
            oReadyState = My.Component.TestComplete.CommonTasks(MyClass.Resources, False)
            ' Any non-Ok state from the common tasks returns without restoring settings.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state still closes files in the working folder and in the folder PreInit
                ' emptied. If that closing fails, its state is returned instead of the original
                ' one.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(MyClass.Paths.WorkingFolder(MyClass.Resources), MyClass.Paths(MyClass.Resources, False), MyClass.Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restoration des parametres initiaux du document
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            ' Fermeture du fichier courant
            My.Component.TestComplete.CloseWorkingFile(MyClass.Resources, 1)
            ' Fermeture de tout fichier document ouvert non sauvegardé.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(MyClass.Resources)
            ' A non-Ok result here leaves user parameters unrestored and folder files open.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Restauration User parameters depuis informations sauvegardées.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture des fichiers ouverts dans les dossiers de travail et destinations
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(MyClass.Paths.WorkingFolder(MyClass.Resources), MyClass.Paths(MyClass.Resources, False), MyClass.Resources)
            ' Closes files in the same two folders as the None path above.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' Tache commune 
            oReadyState = My.Component.TestComplete.FinalTasks(MyClass.Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch myException As WindowsApplicationException
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Wrapped with the TestComplete number and logged before being thrown.
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyClass.GetType().ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_TestComplete_Error
            Trace.TraceError(("Error : " + myException.ToString))
            Throw myException
        End Try
        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestComplete")

        ' Reached only after FinalTasks returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes spécifiques à la classe."
    ''' <summary>
    ''' Classifies a Word field code by its comparison operator (=, &lt;, &gt; or &lt;&gt;) and the
    ''' digit after it. It then checks that the resource strings Var_Friday and Var_Saturday appear
    ''' at fixed offsets. An unexpected digit gives MessageG, the first failed comparison gives
    ''' MessageE or MessageF, and Bravo is returned otherwise.
    ''' </summary>
    Private Function TestMessageState(ByVal codeFieldText As String) As enuMessageState
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "TestMessageState")
        Try
            ' Operators are found in the original text, with a trailing space, but positions come
            ' from fieldWord. Every space (char 32) is removed from fieldWord, so offsets in reste
            ' count only non-space characters.
            Dim fieldWord As String = codeFieldText.Replace(Convert.ToChar(32), "")
            Dim reste As String
            Dim posBegin As Int32

            ' Any text containing '= ', including '<= ' or '>= ', takes this branch. reste then
            ' starts after the first '=' in fieldWord.
            If codeFieldText.Contains("= ") Then
                posBegin = fieldWord.IndexOf("=") + 1
                ' Example: 'A = 1' gives fieldWord 'A=1', posBegin 2 and reste '1'. An operator at
                ' the very end leaves reste empty, so Substring(0, 1) throws and the error is
                ' wrapped with the TestMessageState number.
                reste = fieldWord.Substring(posBegin, fieldWord.Length - posBegin)
                Select Case reste.Substring(0, 1)
                    Case "1"
                        ' Offset 2 skips the digit and one following character. safeSubstring
                        ' yields an empty string when reste is too short, so with reste '1' the
                        ' comparison fails against any non-empty Var_Friday and MessageE is
                        ' returned.
                        If safeSubstring(reste, 2, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageE
                        End If

                        ' The second value is read at Var_Friday's length plus 4. If Var_Friday
                        ' had 6 characters, it would fill indexes 2 to 7, two characters would be
                        ' skipped, and Var_Saturday would be read from index 10. A match falls out
                        ' of the Select, and the '<', '>' and '<>' blocks below are still
                        ' evaluated.
                        If safeSubstring(reste, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then

                        Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageF
                        End If
                    Case "2"
                        ' Digit 2 expects the opposite order: Var_Saturday at offset 2, then
                        ' Var_Friday at Var_Saturday's length plus 4. Failures map to MessageF and
                        ' then MessageE, mirroring case 1.
                        If safeSubstring(reste, 2, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageF
                        End If
                        If safeSubstring(reste, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then

                        Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageE
                        End If
                    Case Else
                        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If
            ' The text '<> ' contains '> ', so this guard and the next keep the plain '<' and '>'
            ' blocks from also handling '<>'.
            If Not codeFieldText.Contains("<> ") Then
                If codeFieldText.Contains("< ") Then
                    posBegin = fieldWord.IndexOf("<") + 1
                    reste = fieldWord.Substring(posBegin, fieldWord.Length - posBegin)
                    ' After '<' only digit 2 is accepted, with Var_Friday first and Var_Saturday
                    ' second; any other digit gives MessageG.
                    Select Case reste.Substring(0, 1)
                        Case "2"
                            If safeSubstring(reste, 2, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then
                                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                                Return enuMessageState.MessageE
                            End If

                            If safeSubstring(reste, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then

                            Else
                                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                                Return enuMessageState.MessageF
                            End If
                        Case Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageG
                    End Select
                End If
            End If

            If Not codeFieldText.Contains("<> ") Then
                If codeFieldText.Contains("> ") Then
                    posBegin = fieldWord.IndexOf(">") + 1
                    reste = fieldWord.Substring(posBegin, fieldWord.Length - posBegin)
                    ' After '>' only digit 1 is accepted, with Var_Saturday first and Var_Friday
                    ' second; any other digit gives MessageG.
                    Select Case reste.Substring(0, 1)
                        Case "1"
                            If safeSubstring(reste, 2, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                                Return enuMessageState.MessageE
                            End If

                            If safeSubstring(reste, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then

                            Else
                                WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                                Return enuMessageState.MessageF
                            End If
                        Case Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageG
                    End Select
                End If
            End If

            If codeFieldText.Contains("<> ") Then
                ' Searching for '>' puts posBegin right after the '<>' pair, so reste begins at
                ' the digit.
                posBegin = fieldWord.IndexOf(">") + 1
                reste = fieldWord.Substring(posBegin, fieldWord.Length - posBegin)
                ' Both digits are accepted after '<>'. A 2 checks Var_Friday then Var_Saturday, a
                ' 1 checks Var_Saturday then Var_Friday, and any other character gives MessageG.
                Select Case reste.Substring(0, 1)
                    Case "2"

                        If safeSubstring(reste, 2, Resources.GetStringValue("Var_Friday").Length) <> Resources.GetStringValue("Var_Friday") Then
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If safeSubstring(reste, Resources.GetStringValue("Var_Friday").Length + 4, Resources.GetStringValue("Var_Saturday").Length) = Resources.GetStringValue("Var_Saturday") Then

                        Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageF
                        End If
                    Case "1"
                        If safeSubstring(reste, 2, Resources.GetStringValue("Var_Saturday").Length) <> Resources.GetStringValue("Var_Saturday") Then
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageE
                        End If
                        If safeSubstring(reste, Resources.GetStringValue("Var_Saturday").Length + 4, Resources.GetStringValue("Var_Friday").Length) = Resources.GetStringValue("Var_Friday") Then

                        Else
                            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                            Return enuMessageState.MessageF
                        End If
                    Case Else
                        WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
                        Return enuMessageState.MessageG
                End Select
            End If
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
            ' Reached when no operator is present or every applicable comparison matched.
            Return enuMessageState.Bravo
        Catch myException As WindowsApplicationException
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
            Throw
        Catch ex As Exception
            ' Wraps unexpected failures, such as Nothing input or an empty reste, with the
            ' TestMessageState number.
            Dim myException As New WindowsApplicationException("Une erreur est survenue dans la fonction TestMessageState de la classe : " & MyClass.GetType.ToString(), ex)
            myException.ErrorNumber = enuExceptionNumber.AU3x8713_TestMessageState_Error
            Trace.TraceError("Error : " & myException.ToString)
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "TestMessageState")
            Throw myException
        End Try
    End Function
    '
    ' Safe Substring.
    ' 
    Private Function safeSubstring(ByVal myString As String, ByVal startIndex As Int32, ByVal length As Int32) As String
        WordTools.TraceHelp.DebutTrace(MyClass.GetType.ToString, "safeSubstring")

        Try
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "safeSubstring")
            ' Returns the requested slice, or String.Empty when startIndex or length fall outside
            ' the string. Other exceptions, such as a Nothing myString, reach the caller.
            Return myString.Substring(startIndex, length)
        Catch ex As System.ArgumentOutOfRangeException
            WordTools.TraceHelp.FinTrace(MyClass.GetType.ToString, "safeSubstring")
            Return String.Empty
        End Try
    End Function
#End Region

#End Region


    ''' <summary>
    ''' Vrai quand une erreur a été traitée pendant l'unité ; remis à Faux au TestComplete.
    ''' </summary>
    Private handleException As Boolean

End Class
