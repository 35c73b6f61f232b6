' Runs one PowerPoint exercise through the assigned-unit lifecycle, in which the six tagged
' squares on slide 1 must end up in a single group. PreInit checks the application and saves the
' user configuration into userParameters. Init copies the exercise file into the working folder
' and opens it into the presentation field, and InitComplete tags slide 1's shapes and saves the
' file. PreTest confirms the working file, its tags and the six squares are still intact, Test
' scores the grouping, and TestComplete closes the files and restores the saved settings. Each
' phase returns the first ReadyState that is not Ok, rethrows WindowsApplicationException
' unchanged and wraps any other exception with this class's error number. userParameters and
' presentation are filled by PreInit and Init and read by the later phases, so those phases need
' the earlier ones to have run.
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions
Imports OfficeCore = Microsoft.Office.Core
Imports MSPPT = Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Friend Class AU2x8318
    Inherits AssignedUnitModel

#Region "Assigned Unit"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region

    ' Declaration des variables 
    Dim userParameters As UserParameters
    ''' <summary>
    ''' Tag helper shared by PreTest, which reads the six squares' states through it, and
    ''' CountGroup, which tests each slide shape with it; TestComplete sets it to Nothing once
    ''' cleanup gets through.
    ''' </summary>
    Private tag As New Tag()
    ''' <summary>
    ''' Working presentation opened by Init; it stays Nothing if the file did not open.
    ''' InitComplete, PreTest and Test all read it, and it is cleared at the end of a successful
    ''' TestComplete.
    ''' </summary>
    Private presentation As MSPPT.Presentation = Nothing

    Protected Property Paths() As Component.Paths
        Get
            ' Views the inherited pioPaths as Component.Paths, and the cast throws if pioPaths
            ' holds another type. Indexed with Resources, it gives the working folder that Init
            ' copies into and TestComplete closes files in.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ' Déclaration du préinit
    '***************************************************************************
    'Fonction     :   PREINIT
    '---------------------------------------------------------------------------
    ' Rôle     : Vérifie que l'application est installée et qu'aucune boîte de
    '            dialogue n'est ouverte, puis sauvegarde la configuration utilisateur
    '***************************************************************************
    ' Entrées  : 
    ' Sorties  : 
    '---------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path, whether an early return, either catch block or the normal end, calls
        ' FinTrace, so each DebutTrace is closed exactly once.
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim ras As ReadyState
            ' The checks run in sequence: the empty Then branches let an Ok state fall through to
            ' the next step, while any other state is returned at once and the later steps never
            ' run.
            ras = My.Component.PreInit.isApplicationInstalled(Resources)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ras
            End If

            ras = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ras
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarde de la configuration utilisateur
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Mode création 
            ras = My.Component.PreInit.FinalTasks(Resources)
            ' FinalTasks runs only after the user configuration has been saved, so even when it
            ' fails, userParameters is already filled for TestComplete to restore.
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ras
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Exceptions already of the unit's own type pass through untouched, so their error
            ' number is kept; only other exceptions are wrapped below.
            Throw
        Catch ex As Exception
            ' The wrapper keeps the original exception as its inner exception, carries this
            ' phase's error number and is logged through Trace before being thrown.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_preinit_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check returned Ok; the base class then supplies the final state.
        Return MyBase.PreInit()
    End Function

    ' Déclaration de l'Init
    '***************************************************************************
    'Fonction     :   INIT
    '---------------------------------------------------------------------------
    ' Rôle     : copie les fichiers de travail dans le dossier de navigation
    '            comme pour mode conception d'une unité
    '***************************************************************************
    ' Entrées  : 
    ' Sorties  : 
    '---------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every exit path.
        Dim infos As Client.Plugin.Base.Component.FileInfos

        Try
            Dim ras As ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return ras
            End If

            ' Copier le fichier source à partir du dossier du composant vers le dossier de travail 

            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos() With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
            }

            ' Creation de la liste (instance) de fichiers à copier 
            infos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                               Resources.GetStringValue("File_DestinationName_1")
            )
            ' Ajout des fichiers à copier
            folderInfos.FileInfosList.Add(infos)

            ' Copy the source folder's files to the destination folder
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' Ouverture du fichier d'exercice 1 
            My.Component.ApplicationManager.Application.Activate()
            ' openFile receives the resource key itself, whereas PreTest resolves
            ' File_DestinationName_1 to its value before passing it on.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            ' Affichage maximisé de la fenêtre
            If Not presentation Is Nothing Then
                ' Skipped when openFile returned Nothing; Init still carries on in that case,
                ' leaving presentation Nothing for the later phases.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSPPT.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde de la configuration ( print Screen ou window selon switches)
            My.Component.Init.SaveParamPresentation(userParameters)

            'Mode création 
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_init_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Libère la mémoire allouée 
            infos = Nothing
        End Try
        ' As in PreInit, the base result is returned only when no step above returned early or
        ' threw.
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ' Code existant de InitComplete 
    '***************************************************************************
    'Fonction     :   INITCOMPLETE
    '---------------------------------------------------------------------------
    ' Rôle     : On tag les formes présentes sur le document de travail qui sont nécéssaires au test
    '
    '***************************************************************************
    ' Entrées  : 
    ' Sorties  : 
    '---------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The steps run in this order: slide 1 is shown in normal view, the shapes on slide 1
            ' of the active presentation are tagged, and only then is the file saved, so the saved
            ' working file carries the tags that PreTest checks later.
            My.Component.InitComplete.CommonTasks(presentation)

            'positionne sur la diapo 1 en mode normal 
            My.Component.InitComplete.ActiveSlide(MSPPT.PpViewType.ppViewNormal, 1, True)

            'tag des shapes utiles pour le test
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'sauvegarde du document
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            Dim ras As ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ras
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_initcomplete_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    '---------------------------------------------------------------------------
    'Fonction     :   Pré Test 
    '---------------------------------------------------------------------------
    'Rôle         :  
    '***************************************************************************
    ' Entrées  :
    ' Sorties  :
    '***************************************************************************
    Public Overrides Function PreTest() As ReadyState

        ' Déclaration des variables
        Dim ras As ReadyState
        ' Filled by the six-square loop and consumed by IsFormDeleted318; shapeList and strTagList
        ' are built in the same order, square 1 to square 6.
        Dim shape As Tag.ShapeState
        Dim shapeList As New List(Of Tag.ShapeState)
        Dim strTagList As New List(Of String)
        Dim typeShape As OfficeCore.MsoAutoShapeType = 0
        'si action interdite => Mode Assistant

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' 1 - Vérifier que nous sommes sur le bon point 
            ras = My.Component.PreTest.CommonTasks(Resources)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

            ' 2 - Revenir sur le logiciel 
            My.Component.ApplicationManager.Activate(False)

            ' Vérifier que le document est ouvert et le mettre en focus
            ras = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

            ' Vérifier que le document est toujours actif
            ras = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

            ' Vérifier que le document est toujours tagué
            ras = My.Component.PreTest.TagOk(Resources, presentation)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

            ' Vérifier que les diapositives existent
            ras = My.Component.PreTest.SlidesOk(Resources, presentation, 4)
            ' Passes 4 to SlidesOk; every later check in this unit, and Test, look only at slide
            ' 1.
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

            'récupère l'état des 6 carrés tagués
            For i = 1 To 6
                ' The keys Var_TagSquare1 to Var_TagSquare6 are built from i and resolved to tag
                ' values. Each square's state is read from slide 1 of the active presentation, not
                ' from the presentation field, so the check follows whichever presentation
                ' PowerPoint has active.
                shapeList.Add(tag.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Resources.GetStringValue(("Var_TagSquare" & i)), True))
                strTagList.Add(Resources.GetStringValue(("Var_TagSquare" & i)))
            Next

            'vérifie que les carrés n'ont pas été supprimés
            typeShape = OfficeCore.MsoAutoShapeType.msoShapeRectangle
            For Each shape In shapeList
                ' typeShape was set to rectangle just above, so IsFormDeleted318 also checks the
                ' shape kind; left at 0, it would only look at LessShape. The first square that
                ' fails ends the loop and its state is returned.
                ras = IsFormDeleted318(Resources, presentation, 1, shape, typeShape)
                If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
                Else
                    Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ras
                End If
            Next

            'vérifie que les carrés n'ont pas été copiés et colés (non tagués)
            For Each tagName As String In strTagList
                ' Runs only after all six deletion checks passed. Each square's tag value, not its
                ' resource key, is passed, and the first square reported as copied ends PreTest.
                ras = My.Component.PreTest.IsFormCopied(Resources, presentation, 1, tagName)
                If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
                Else
                    Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return ras
                End If
            Next

            ras = My.Component.PreTest.FinalTasks(Resources)
            ' Written with <> unlike the other checks, but with the same effect: any state other
            ' than Ok is returned.
            If ras.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ras
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_pretest_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            ' Libère la mémoire allouée au shapestate
            shape = Nothing
            shapeList = Nothing
            typeShape = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function


    '---------------------------------------------------------------------------
    'Fonction     :   TEST 
    '---------------------------------------------------------------------------
    'Rôle         :   Vérifie que les 6 carrés forment un seul groupe
    '***************************************************************************
    ' Entrées  : Le résultat
    ' Sorties  : Le résultat passé par référence
    '***************************************************************************
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim iCount As Integer = 0
        Dim groupShape As MSPPT.Shape = Nothing
        Dim shapeRange As MSPPT.ShapeRange = Nothing

        ' Initialise le résultat du test
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' CountGroup leaves groupShape on the last counted group of slide 1, so with exactly
            ' one group it is that group. Every verdict below returns an Ok ReadyState and reports
            ' pass or fail only through result.Score and result.Message.
            iCount = CountGroup(presentation, groupShape)

            'si 0 groupe => écran rouge NE MERITE PAS SRF élève n à fait preuve de résultat favorable
            If iCount = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si >1 groupes écran rouge B, 
            If iCount > 1 Then
                ' More than one shape counted by CountGroup, for example iCount = 2, gets the B
                ' message with score 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si identités non cubes => écran rouge NE MERITE PAS SRF élève n à fait preuve de résultat favorable
            If Not CubesinGroup(groupShape) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Si le groupe ne contient pas 6 éléments => C
            If groupShape.GroupItems.Count <> 6 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Si le dégroupage marche à l'exercice, rétablir le groupe 
            shapeRange = groupShape.Ungroup()
            ' Ungroup actually splits the group, and its range count must also be 6; any other
            ' count gets the B message.
            If shapeRange.Count <> 6 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Regroup puts the six shapes back into a group, so a passing answer leaves them
            ' grouped on slide 1.
            shapeRange.Regroup()


            ' OK ! C'est bon !
            result.Score = 100
            result.Message = Resources.HtmlWellDone     ' OK !

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_test_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            groupShape = Nothing
            shapeRange = Nothing
        End Try

        ' Reached only after the full score was set; the failing verdicts return earlier with
        ' their own trace message.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    '***************************************************************************
    'Fonction     :   TestComplete 
    '---------------------------------------------------------------------------
    'Rôle : - referme les différents documents
    ' - replace la base de registre 
    '***************************************************************************
    Public Overrides Function TestComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'récupère le contexte réalisable de l'action 
            Dim ras As ReadyState = My.Component.TestComplete.CommonTasks(Resources)


            ' Any state other than Ok ends cleanup in this branch after the application settings
            ' are restored; only Ok goes on to the full close sequence below.
            If ras.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If ras.ReadyState = ReadyState.EnuReadyState.None Then
                    ' The None state alone first closes every file in the working and template
                    ' folders. A failure there restores the user configuration and is returned.
                    Dim ras2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If ras2.ReadyState = ReadyState.EnuReadyState.Ok Then
                    Else
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return ras2
                    End If
                End If

                ' Restores the application settings for every state other than Ready, as a
                ' failed close above does.
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ras
            End If

            ' Full cleanup runs in this order: presentation settings are restored before working
            ' file 1 is closed, and other files are closed next. Application settings are then
            ' restored before every file left in the working and template folders is closed, and
            ' the application is quit for a hidden presentation before FinalTasks. Each checked
            ' step returns its state on failure, skipping the rest.
            My.Component.TestComplete.RestoreParamPresentation(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ras = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ras
            End If

            My.Component.TestComplete.RestoreParamApplication(userParameters)
            ras = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ras
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()
            ras = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If ras.ReadyState = ReadyState.EnuReadyState.Ok Then
            Else
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ras
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_testcomplete_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        ' Libérer la mémoire allouée aux instances
        presentation = Nothing
        tag = Nothing
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function


    '======================================================================================================================
    ' Fonctions addtionnelles

    Private Function CountGroup(presentation As MSPPT.Presentation, Optional ByRef groupShape As MSPPT.Shape = Nothing) As Integer

        ' Counts the shapes on slide 1 that are groups and pass tag.CheckTag with an empty second
        ' argument. It returns that count and sets groupShape to the last such shape in slide
        ' order. Example: if shapes 2 and 4 qualify, it returns 2 and groupShape is shape 4; if
        ' none qualify, groupShape keeps whatever the caller passed.
        Dim iCount As Integer
        Dim x As Integer
        iCount = 0
        Tracehelp.DebutTrace(Me.GetType.ToString, "CountGroup")

        Try
            For x = 1 To presentation.Slides(1).Shapes.Count
                ' Uses And, not AndAlso, so CheckTag runs on every shape, grouped or not, and
                ' anything it throws surfaces even for shapes that are not groups.
                If tag.CheckTag(presentation.Slides(1).Shapes(x), "") And presentation.Slides(1).Shapes(x).Type = OfficeCore.MsoShapeType.msoGroup Then
                    iCount = iCount + 1
                    groupShape = presentation.Slides(1).Shapes(x)
                End If

            Next x

            Tracehelp.FinTrace(Me.GetType.ToString, "CountGroup", "iCount")
            Return iCount

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountGroup du point : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_countgroup_error}
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CountGroup")
            Throw newEx
        End Try

    End Function


    Private Function CubesinGroup(groupShape As MSPPT.Shape) As Boolean
        ' Returns True only when the group's items carry all six square tag values; extra items
        ' and repeated tags do not make it False, and Test catches those afterwards with its item
        ' count.
        Dim tagList As New MyListOfString
        Dim QuestiontagList As New MyListOfString

        Tracehelp.DebutTrace(Me.GetType.ToString, "CubesinGroup")
        Try

            For i = 1 To 6
                tagList.Add(Resources.GetStringValue(("Var_TagSquare" & i)))
            Next
            For Item = 1 To groupShape.GroupItems.Count
                Try
                    ' Reads each item's Identite tag and keeps it only if its first eight
                    ' characters are JALRALOR. A value shorter than eight characters makes
                    ' Substring throw ArgumentOutOfRangeException, which is swallowed, so that
                    ' item is just skipped. An expected square tag can therefore be found only if
                    ' its value begins with that prefix.
                    If groupShape.GroupItems(Item).Tags.Item("Identite").Substring(0, 8) = "JALRALOR" Then
                        QuestiontagList.Add(groupShape.GroupItems(Item).Tags.Item("Identite"))
                    End If
                Catch ex As ArgumentOutOfRangeException
                End Try
            Next

            ' A group with no prefixed tags at all, for example one made only of untagged shapes,
            ' fails without the list being checked.
            If QuestiontagList.Count = 0 Then
                Tracehelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "False")
                Return False
            End If

            ' Each expected tag must appear at least once. Example: items tagged as squares 1 to 5
            ' plus one untagged shape leave square 6 missing, so the result is False.
            For Each element In tagList
                If Not QuestiontagList.Contains(element) Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "True")
                    Return False
                End If
            Next

            Tracehelp.FinTrace(Me.GetType.ToString, "CubesinGroup", "True")
            Return True

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CubesinGroup du point : " + Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_cubesingroup_error}
            Trace.TraceError("Error : " + newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "CubesinGroup")
            Throw newEx
        Finally
            tagList = Nothing
            QuestiontagList = Nothing
        End Try

    End Function


    '***************************************************************************
    'Fonction     :   IsFormDeleted318 
    '---------------------------------------------------------------------------
    'Rôle         : Vérifie que la forme n'a pas été supprimée 
    '***************************************************************************
    Private Function IsFormDeleted318(unitResources As Client.Plugin.Base.V1.ResourceManager, presentation As MSPPT.Presentation, numSlide As Integer, returnShape As Tag.ShapeState,
                                      Optional typeShape As OfficeCore.MsoAutoShapeType = 0) As ReadyState

        ' The warning dialog is prepared first, so every failing case below returns the same
        ' content with ShowDialogAndStartAgain.
        Dim MsgBox As New MessageBoxContent
        Dim ShapeTest As MSPPT.Shape = Nothing

        Tracehelp.DebutTrace(Me.GetType.ToString, "IsFormDeleted318")

        Try
            'Message d'erreur

            MsgBox.Message = unitResources.GetStringValue("General_Message_D")
            MsgBox.Title = unitResources.GetStringValue("MessageBox_Title_Warning")
            MsgBox.Buttons = MessageBoxButtons.OK
            MsgBox.Icon = MessageBoxIcon.Exclamation

            ' A state flagged LessShape fails at once, before its shape index is read.
            If returnShape.LessShape Then
                Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox)
            End If

            ' dans le cas d'une forme de type Autoshape  vérifier que la valeur du shape est la bonne (pas un nouveau shape)
            If typeShape <> 0 Then

                ' When typeShape is 0, the kind check is skipped entirely. Otherwise the shape at
                ' ShapeIndex on the given slide is read: if it is a group, each of its items is
                ' examined, and if not, its own AutoShapeType must equal typeShape.
                If presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).Type = OfficeCore.MsoShapeType.msoGroup Then

                    'Dans le cas d'une forme de type group vérifier pour toutes les formes que la valeur est la bonne (pas un nouveau shape)
                    ShapeTest = presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex)
                    For Item = 1 To ShapeTest.GroupItems.Count
                        Try
                            ' Only items whose Identite matches one of the six square tags and
                            ' that are autoshapes are compared, so untagged or non-autoshape items
                            ' never fail the check, and Or evaluates all six comparisons. The tag
                            ' values come from the Resources member, while the message comes from
                            ' the unitResources parameter. Example: with typeShape set to
                            ' rectangle, an item tagged as square 3 but with an oval AutoShapeType
                            ' returns the warning.
                            If ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare1") Or
                            ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare2") Or
                            ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare3") Or
                            ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare4") Or
                            ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare5") Or
                            ShapeTest.GroupItems(Item).Tags.Item("Identite") = Resources.GetStringValue("Var_TagSquare6") Then
                                If ShapeTest.GroupItems(Item).Type = OfficeCore.MsoShapeType.msoAutoShape Then
                                    If ShapeTest.GroupItems(Item).AutoShapeType <> typeShape Then
                                        Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox)
                                    End If
                                End If
                            End If
                        Catch ex As ArgumentOutOfRangeException
                        End Try
                    Next
                Else
                    ' Example: PreTest passes rectangle, so if the shape at a square's index has
                    ' any other autoshape type, the warning is returned.
                    If presentation.Slides(numSlide).Shapes(returnShape.ShapeIndex).AutoShapeType <> typeShape Then
                        Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, MsgBox)
                    End If
                End If
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction IsFormDeleted", ex) With {.ErrorNumber = enuExceptionNumber.AU2x8318_isformdeleted318_error}
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318")
            Throw newEx
        Finally
            ' desallouer les zones mémoires
            ShapeTest = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "IsFormDeleted318", "Ok")
        ' Reached when nothing failed, including every call made with typeShape 0 and a state not
        ' flagged LessShape.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' One code per method that wraps unexpected exceptions, set as ErrorNumber on the
    ''' WindowsApplicationException that method throws.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8318_preinit_error = 74531791
        AU2x8318_init_error = 74531792
        AU2x8318_initcomplete_error = 74531793
        AU2x8318_pretest_error = 74531794
        AU2x8318_test_error = 74531795
        AU2x8318_testcomplete_error = 74531796
        AU2x8318_countgroup_error = 74531797
        AU2x8318_cubesingroup_error = 74531798
        AU2x8318_isformdeleted318_error = 74531799
    End Enum

End Class
