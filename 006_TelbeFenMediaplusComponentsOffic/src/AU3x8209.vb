' Runs one Word document exercise through the lifecycle phases PreInit, Init, PreTest and
' TestComplete. Each phase opens and closes a trace and turns unexpected exceptions into a
' WindowsApplicationException carrying its own number from enuExceptionNumber. PreInit checks the
' application, empties the working folder, stops the related processes and keeps the user
' parameters in savedUserParameters. Init copies the source file into the working folder, opens
' the copy in Word and stores it in document. PreTest and TestComplete then rely on that state, so
' PreInit must run before Init, and Init before PreTest. IsTextModified compares two bookmark
' ranges against reference text held by docManager.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component


Friend Class AU3x8209

    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set in PreInit, then read by Init (SaveParamDocument) and twice by TestComplete. It stays
    ''' Nothing if PreInit returned early or threw before its last step.
    ''' </summary>
    Private savedUserParameters As UserParameters
    ''' <summary>
    ''' Created with the instance and shared between the PreTest numbering check and IsTextModified,
    ''' which reads its reference texts under the keys "s01" and "s02".
    ''' </summary>
    Private docManager As New DocumentManager
    ''' <summary>
    ''' Nothing until Init opens the working copy. PreTest hands this same field to GetDocument,
    ''' IsDocumentActive, BookmarkExists and IsNumberparagraphOK.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

    ' override
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ' shadow
    Protected Shadows Property Paths() As Paths
        Get
            ' Reads and writes the base field pioPaths, so a value set through this shadowing
            ' property and one set through the base member are the same object.
            Return MyBase.pioPaths
        End Get
        Set(vsValue As Paths)
            MyBase.pioPaths = vsValue
        End Set
    End Property

    ' override
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every exit below, whether by return or by throw, calls FinTrace first, so each
        ' DebutTrace is matched by exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' ---------------------------------------------------------------
            ' Vérification de la présence de l'application avant lancement
            Dim lomReadyState As ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            ' Any state other than Ok is returned unchanged before the folder is emptied or
            ' processes are stopped. In that case savedUserParameters is not set.
            If lomReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return lomReadyState
            End If

            ' ---------------------------------------------------------------
            ' Vider le répertoire de travail 
            Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(MyBase.Resources, False))

            ' -----------------------------------------------------
            ' Tuer les processus de l'application et associés
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            ' ---------------------------------------------------------------
            ' Save user parameters
            savedUserParameters = My.Component.PreInit.SaveUserParameters(MyBase.Resources)

            ' Catch
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown as is, so it keeps its own
            ' error number and stack instead of being wrapped again.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the PreInit number, and it is logged before being thrown.
            Dim ObjEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString(), ex)
            ObjEx.ErrorNumber = enuExceptionNumber.AU3x8209_PreInit_Error
            Trace.TraceError("Error : " & ObjEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw ObjEx
        End Try

        ' Fin traçage 
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Only reached when the application check passed and every step succeeded; the result then
        ' comes from the base class.
        Return MyBase.PreInit
    End Function

    ' override
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can clear it on both success and failure.
        Dim lomFileInfos As Base.Component.FileInfos

        Try

            ' ---------------------------------------------------------
            ' 1. Copier les fichiers du SOURCEFOLDER vers WORKINGFILE 
            ' pour avoir une sauvegarde du fichier source et ManageSection le document destination
            Dim lomFileCopyInfos As New Base.Component.FolderInfos
            ' Copies a single file: the resource File_SourceName_1 from the source path is copied
            ' into the working folder as File_DestinationName_1. The source is left as it was, and
            ' only the copy is opened and edited.
            lomFileCopyInfos.SourceFolder = Paths.SourceFilePath
            lomFileCopyInfos.DestinationFolder = Paths.WorkingFolder(MyBase.Resources)
            lomFileInfos = New Base.Component.FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            lomFileCopyInfos.FileInfosList.Add(lomFileInfos)
            Base.Component.FileSystem.FileCopy(lomFileCopyInfos)

            ' ---------------------------------------------------------
            ' 5. Open the file in Word
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            ' Activates the copy just opened before the view, parameter and final steps, none of
            ' which receives the document object.
            document.Activate()


            ' ---------------------------------------------------------------
            ' ManageSection View Direction le basculement des Vues Normal Plan 
            My.Component.Init.ManageInitialView(Paths)

            ' ---------------------------------------------------------------
            ' 2. ManageSection user parameters
            My.Component.Init.SaveParamDocument(savedUserParameters)


            ' ---------------------------------------------------------------
            ' Common tasks
            My.Component.Init.FinalTasks(MyBase.Resources, Paths)


            ' Catch
        Catch ex As WindowsApplicationException
            ' Rethrown unchanged, like in PreInit, so the helper's error number survives.
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            ' Wraps anything else with the Init number (74521413) and keeps the original as the
            ' inner exception.
            Dim ObjEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString(), ex)
            ObjEx.ErrorNumber = enuExceptionNumber.AU3x8209_Init_Error
            Trace.TraceError("Error : " & ObjEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw ObjEx
        Finally
            ' Runs on both success and failure, after a catch block has already rethrown.
            lomFileInfos = Nothing
        End Try

        ' fin Traçage
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Returns the base Init state; Init itself never returns a non-Ok state and reports
        ' failure only by throwing.
        Return MyBase.Init
    End Function

    ' override
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Checks run in a fixed order: common tasks, document retrieval, active window, views,
            ' bookmarks, numbering. The first state that is not Ok is returned at once, so only
            ' the earliest failure is reported and the later checks are skipped.
            Dim lomReadyState As ReadyState = My.Component.PreTest.CommonTasks(MyBase.Resources, False)
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------
            ' Activer l'application
            My.Component.ApplicationManager.Activate()

            ' ****************************************************************
            ' Récupérer le document et positionner sa vue 
            lomReadyState = My.Component.PreTest.GetDocument(MyBase.Resources, document, Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Retrieves the document using the field set in Init and the path of the working copy
            ' built from File_DestinationName_1, the same name Init opened.
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If

            ' -----------------------------------------------------------------
            ' Vérifier si la fenetre est active
            lomReadyState = My.Component.PreTest.IsDocumentActive(MyBase.Resources, document)
            ' Runs on the document from the previous step, so it depends on GetDocument having
            ' returned Ok.
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------
            ' tester que les bons affichages sont actifs 
            lomReadyState = My.Component.PreTest.ViewIncorrect(MyBase.Resources)
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------
            ' vérifie présence des signets 
            lomReadyState = My.Component.PreTest.BookmarkExists(MyBase.Resources, document, {"e01", "s01", "s02", "t01"})
            ' All four bookmarks are checked. s01 and s02 are the ones whose text IsTextModified
            ' compares with the docManager references.
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------
            ' Vérifier s'il y a des modifications sur les numérotations.   
            lomReadyState = My.Component.PreTest.IsNumberparagraphOK(MyBase.Resources, document, docManager)
            ' Receives docManager, the instance that also supplies the bookmark references read in
            ' IsTextModified.
            If lomReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return lomReadyState
            End If


            ' ================================================================
            ' Catch
        Catch ex As WindowsApplicationException
            ' As in the other phases, framework exceptions pass through unchanged, and anything
            ' else is wrapped with the PreTest number.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ObjEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString(), ex)
            ObjEx.ErrorNumber = enuExceptionNumber.AU3x8209_PreTest_Error
            Trace.TraceError("Error : " & ObjEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw ObjEx
        End Try

        ' fin traçage 
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when all six checks returned Ok.
        Return MyBase.PreTest
    End Function

    ' override
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' A non-Ok state ends the phase without restoring parameters. Only the None state
            ' first tries to close files in both working folders. If that cleanup is not Ok, its
            ' state is returned instead of None; otherwise None is returned.
            Dim lomReadyState As ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources, False)
            If lomReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lomReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Passes the working folder twice, once with the default second argument and
                    ' once with False, the same two variants used in Init and PreInit.
                    Dim lomReadyStateAddOn As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyBase.Resources), Paths.WorkingFolder(MyBase.Resources, False), MyBase.Resources)
                    If lomReadyStateAddOn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return lomReadyStateAddOn
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------------
            ' ManageSection les parametres utilisateurs
            My.Component.TestComplete.RestoreParamDocument(savedUserParameters)

            ' ----------------------------------------------------------------------
            ' Fermer les fichiers istos et non isto
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1)

            ' ----------------------------------------------------------------------
            ' Fermer les autres fichiers 
            lomReadyState = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            ' If closing other files fails, the phase returns here, so RestoreUserParameters and
            ' the final folder cleanup are skipped.
            If lomReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lomReadyState
            End If

            ' ----------------------------------------------------------------------
            ' Restaurer les "parametres utilisateurs"
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' Same folder cleanup as the None branch above, done here on the normal path after the
            ' user parameters are restored.
            lomReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(MyBase.Resources), Paths.WorkingFolder(MyBase.Resources, False), MyBase.Resources)
            If lomReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lomReadyState
            End If

            ' -------------------------------------------------------------------
            ' Common tasks
            lomReadyState = My.Component.TestComplete.FinalTasks(MyBase.Resources)
            ' The final common tasks run last, and their non-Ok state is returned as is.
            If lomReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return lomReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim ObjEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString(), ex)
            ObjEx.ErrorNumber = enuExceptionNumber.AU3x8209_TestComplete_Error
            Trace.TraceError("Error : " & ObjEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw ObjEx
        End Try

        ' Fin traçage 
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        ' Returns the base state only after every cleanup step has reported Ok.
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Returns True as soon as either range's text differs from its docManager reference. Each text
    ''' has its tab characters removed and is split on "(". The part before the first "(" may differ
    ''' only by one trailing space on the reference. The part between the first and second "(" must
    ''' match exactly.
    ''' </summary>
    Private Function IsTextModified(signet1 As Microsoft.Office.Interop.Word.Range, signet2 As Microsoft.Office.Interop.Word.Range) As Boolean
        Dim tableau() As String
        Dim tableau2() As String
        ' Character code 9 is the tab, which is removed before comparing; "(" is the split point.
        Dim charSeparateCode As Char = Convert.ToChar(9)
        Dim charSeparateBase As Char = Convert.ToChar("(")
        TraceHelp.DebutTrace(Me.GetType.ToString(), "IsTextModified")

        Try

            'Vérifie si l'automatisation (Reference etudes.V04.021215.doc.docx) a été modifiée
            tableau = docManager.Bookmarks("s01").Replace(charSeparateCode, String.Empty).Split(charSeparateBase)
            tableau2 = signet1.Text.Replace(charSeparateCode, String.Empty).Split(charSeparateBase)

            ' Example: reference "Ref (x)" and range text "Ref\t(x)". The reference splits into
            ' "Ref " and "x)", and the range, with its tab removed, "Ref(x)", splits into "Ref"
            ' and "x)". "Ref " equals "Ref" plus a space, so this test passes.
            If tableau(0) <> tableau2(0) And tableau(0) <> tableau2(0) & Convert.ToChar(32) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified", "True")
                Return True
            End If

            ' Only index 1 is compared, so any text after a second "(" is ignored. If either text
            ' has no "(", index 1 does not exist. The resulting exception is caught below and
            ' reported with the IsTextModified number.
            If tableau(1) <> tableau2(1) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified", "True")
                Return True
            End If


            'Vérifie si l'automatisation (Capitulation assemblage.V04.161115.docx.docx) a été modifiée
            tableau = docManager.Bookmarks("s02").Replace(charSeparateCode, String.Empty).Split(charSeparateBase)
            ' Same comparison as for s01, applied to the second range and the "s02" reference.
            tableau2 = signet2.Text.Replace(charSeparateCode, String.Empty).Split(charSeparateBase)

            If tableau(0) <> tableau2(0) And tableau(0) <> tableau2(0) & Convert.ToChar(32) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified", "True")
                Return True
            End If

            If tableau(1) <> tableau2(1) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified", "True")
                Return True
            End If


            ' False only when both bookmarks pass both comparisons.
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified", "False")
            Return False

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified")
            Throw
        Catch ex As Exception
            ' Wraps exceptions such as a missing "s01" or "s02" key or a short split with the
            ' number 74521419.
            Dim ObjEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsTextModified du point : " & MyBase.GetType.ToString(), ex)
            ObjEx.ErrorNumber = enuExceptionNumber.AU3x8209_IsTextModified_Error
            Trace.TraceError("Error : " & ObjEx.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "IsTextModified")
            Throw ObjEx
        End Try
    End Function


    ' ----------------------------------------------------
    ' Liste des numéros d'erreurs qui sont propres à ce point
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Numbers run consecutively from 74521412. Each catch block above assigns one of them, so
        ''' a logged error shows which phase or helper failed.
        ''' </summary>
        AU3x8209_PreInit_Error = 74521412
        AU3x8209_Init_Error = 74521413
        AU3x8209_InitComplete_Error = 74521414
        AU3x8209_PreTest_Error = 74521415
        AU3x8209_Test_Error = 74521416
        AU3x8209_TestComplete_Error = 74521417
        AU3x8209_IsFirstTab2CmModified_Error = 74521418
        AU3x8209_IsTextModified_Error = 74521419
        AU3x8209_CountTab_Error = 74521420
        AU3x8209_FindTabPosition_Error = 74521421
        AU3x8209_CheckTabPosition_Error = 74521422
    End Enum

End Class
