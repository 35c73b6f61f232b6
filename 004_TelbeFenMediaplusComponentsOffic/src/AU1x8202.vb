' Runs one Access exercise through the five lifecycle phases of AssignedUnitModel, where each
' phase reports a ReadyState and stops at the first helper result that is not Ok. PreInit
' validates the client, empties the working folder and saves registry and user parameters into
' userParameters, which TestComplete later restores. Init copies the source database into that
' folder and opens it in Access, and InitComplete opens the table named by the
' var_tableCommandes_Name resource. PreTest checks that Access, the database and that table are in
' a usable state, and Test grades the table's fields. In every phase an unexpected exception is
' wrapped in a WindowsApplicationException carrying a phase-specific ErrorNumber.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>
''' Grading never changes the ReadyState: a wrong answer is reported through result.Message, and
''' only a correct one sets result.Score.
''' </summary>
Friend Class AU1x8202

    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One code per lifecycle phase, copied into ErrorNumber when a phase wraps a foreign
    ''' exception, so callers can tell which phase failed even where the message text is the same.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8202_preinit_error = 74685320
        AU1x8202_init_error = 74685321
        AU1x8202_initcomplete_error = 74685322
        AU1x8202_pretest_error = 74685323
        AU1x8202_test_error = 74685324
        AU1x8202_testcomplete_error = 74685325
    End Enum

#End Region

#Region "Variables privées"

    ''' <summary>
    '''  Classe de gestion des paramètres utilisateurs.
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As New Tools.UserParameters

    ''' <summary>
    '''  Classe utilitaires multiples.
    ''' </summary>
    ''' <remarks></remarks>
    Private common As New Tools.Common

    ''' <summary>
    '''  Boites de dialogues.
    ''' </summary>
    ''' <remarks></remarks>
    Private dialogbox As New Tools.DialogBox

#End Region

#Region "Accesseurs"

    ''' <summary>
    '''  Retourne le GUID de l'AssignedUnit (chaine vide pour le test).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' Guid is a value type, so Nothing here yields the structure's default value rather
            ' than a null reference.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''  Gestion des chemins de l'AssignedUnit.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member only for calls made through this type; code holding an
            ' AssignedUnitModel reference reaches the base member instead, which may not read
            ' pioPaths.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes"

#Region "Prétraitement"

    ''' <summary>
    '''  Pré-initialisation de l'AssignedUnit et mise en place javascript. En cas d'erreur lors de ce code une exception de type <see cref="WindowsApplicationException" /> sera lancée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Cette fonction sera utilisée afin de controler que l'utilisateur à les droits d'exécuter l'AssignedUnit et rafraichir les icones et l'état du panel.</remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim ret As Base.AssignedUnit.ReadyState

        ' Every exit path below, including early returns and rethrows, calls FinTrace with the
        ' same method name so each trace start gets a matching end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

#Region "Partie SI"

            ' Initialise les objets
            ret = My.Component.PreInit.initAU(Resources)

            ' A failed resource initialisation returns at once, before the working folder is
            ' emptied or any parameter is saved.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            ' Vérifie si l'application cliente est valide
            ret = My.Component.PreInit.IsValidApplication
            ' Only when this client check also passes does the method go on to empty the working
            ' folder and save registry and user parameters, so TestComplete must not assume those
            ' values exist after an early PreInit return.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ret
            End If

            ' Nettoie le dossier temporaire
            common.emptyTheFolder(Paths.WorkingFolder)

#End Region

#Region "Partie AU"

            ' Sauvegarde des paramètres de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' Utilitaires
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Méthode encapsulée dans un try … catch qui ne retourne pas d'erreur.
            My.Component.PreInit.FinalTasks(userParameters)

#End Region

        Catch objWindowsApplicationException As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged with a bare
            ' Throw, keeping its stack trace and its own ErrorNumber instead of the PreInit code.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch objException As Exception
            ' Any other exception becomes the inner exception of a new
            ' WindowsApplicationException, so the original cause stays reachable by the caller.
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_preinit_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objNewWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the final state comes from the base class, not from the last helper result
        ' held in ret.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Initialisation"

    ''' <summary>
    '''  Mise en place de l'environnement de la ressource partagée et ouverture des fichiers nécessaires. En cas d'erreur lors de ce code une exception de type <see cref="WindowsApplicationException" /> sera lancée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim ret As Base.AssignedUnit.ReadyState
        Dim objFileInfos As Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Initialise les objets
            ret = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state from the shared initialisation stops Init before any file is copied
            ' or opened.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return ret
            End If

            ' Copy plan with one source folder, one destination folder and a list of file pairs;
            ' here the list holds exactly one pair.
            Dim CopyFiles As New Base.Component.FolderInfos

            CopyFiles.SourceFolder = Paths.SourceFilePath
            ' The destination is the working folder that PreInit emptied, so the copy lands in a
            ' folder with no leftovers from an earlier run.
            CopyFiles.DestinationFolder = Paths.WorkingFolder

            ' Both file names come from resources, so changing the exercise file means editing the
            ' resource keys, not this code.
            objFileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            CopyFiles.FileInfosList.Add(objFileInfos)
            ' The copy must finish before the database is opened on the next step, because Access
            ' opens the copy in the working folder, never the source.
            Base.Component.FileSystem.FileCopy(CopyFiles, False)

            ' Paths is indexed by the resource key of the destination name, which is expected to
            ' resolve to the full path of the file just copied.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))

            ' Methodes centralisées
            My.Component.Init.FinalTasks()

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch objException As Exception
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_init_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objNewWindowsApplicationException
        Finally
            ' The Finally clears the local reference on success, on the early return and on both
            ' exception paths alike.
            objFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, a successful run hands the final state to the base class.
        Return MyBase.Init()

    End Function

#End Region

#Region "Post Initialisation"

    ''' <summary>
    '''  Toutes les actions à réaliser avant le démarrage du test. En cas d'erreur lors de ce code une exception de type <see cref="WindowsApplicationException" /> sera lancée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim ret As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

#Region "Partie SI"

            ' Initialise les objets
            ret = My.Component.InitComplete.CommonTasks
            ' The table is opened only after the shared post-initialisation tasks report Ok.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

#End Region

#Region "Partie AU"

            ' The third argument True selects the table in the database window rather than in an
            ' open view, before the table itself is opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)
            ' Opens the same table in normal datasheet view with edit mode, the state PreTest
            ' later checks with isObjectOpened, isObjectActivated and IsValidMode.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' Méthodes centralisées
            ret = My.Component.InitComplete.FinalTasks()

            ' FinalTasks can still veto the phase after the table is open; its non-Ok state is
            ' returned as is.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ret
            End If

#End Region

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch objException As Exception
            ' The message text matches the one in Init, so only the ErrorNumber set next tells the
            ' two phases apart.
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_initcomplete_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objNewWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "Vérifications avant le test"

    ''' <summary>
    '''  Toutes les actions à réaliser avant le démarrage de la vérification du résultat. En cas d'erreur lors de ce code une exception de type <see cref="WindowsApplicationException" /> sera lancée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Dim ret As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

#Region "Partie SI"

            ' Initialise les objets
            ret = My.Component.PreTest.CommonTasks
            ' Each check below runs only when every earlier one returned Ok, so later checks may
            ' assume Access is active, the database is open and the table exists.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

#End Region

#Region "Partie AU"

            ' Activate l'Access
            My.Component.ApplicationManager.Activate()

            ' Vérifie si la base de données est ouverte
            ret = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Checks that the copy opened by Init, identified by the same resource key into Paths,
            ' is still the open database.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérifie si l'objet existe
            ret = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Existence of the table is checked before whether it is open, activated or in a valid
            ' mode, since those later checks refer to the same object.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérifie si l'objet est ouvert
            ret = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérifie si l'objet est activé
            ret = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérifie si l'application est en mode édition
            ret = My.Component.PreTest.IsInEditMode(False)
            ' The argument False is passed unchanged to IsInEditMode; a non-Ok result ends PreTest
            ' with that state.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' Vérifie si le mode est ok
            ret = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

            ' The shared final pre-test tasks run only after all table checks passed.
            ret = My.Component.PreTest.FinalTasks()

            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ret
            End If

#End Region

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch objException As Exception
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_pretest_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objNewWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' On success the base class supplies the returned state.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    '''  Retourne l'état de réussite de la ressource.
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' Looked up by the resource name; if the table is missing, Item throws and the failure is
        ' reported as a test_error.
        Dim objTableDef As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim blnIsOk As Boolean = False
        ' Minus one marks a field that has not been found; any real field index is zero or
        ' greater.
        Dim lngPositionNumCom As Integer = -1
        Dim lngPositionDateCom As Integer = -1
        ' Holds the data type of the field matched by var_FieldRegle_Name; it is read only when
        ' blnIsOk shows that field was found.
        Dim myField As Microsoft.Office.Interop.Access.Dao.DataTypeEnum

        ' The result is created before the Try so the ByRef caller always receives an object, even
        ' when the method throws.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            objTableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            ' The table must have exactly three fields; any other count gives the
            ' Html_Response_SRF message, returns Ok and leaves the score unset.
            If objTableDef.Fields.Count <> 3 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Names are compared case-insensitively by lowering both sides, so a field named
            ' NUMCOM matches a resource value of numcom.
            For Ind As Integer = 0 To objTableDef.Fields.Count - 1
                If objTableDef.Fields.Item(Ind).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldRegle_Name").ToLower Then
                    blnIsOk = True
                    myField = objTableDef.Fields.Item(Ind).Type
                End If
                If objTableDef.Fields.Item(Ind).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                    lngPositionNumCom = Ind
                End If
                If objTableDef.Fields.Item(Ind).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name").ToLower Then
                    lngPositionDateCom = Ind
                End If
            Next

            ' Checks run in a fixed order, B then C then E then D, so the message shows the first
            ' failing rule even when several rules fail.
            If blnIsOk = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The field named by var_FieldRegle_Name must be of type dbBoolean; a text or number
            ' field of that name gives Html_Response_C.
            If myField <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both the number field and the date field must exist; if either index is still minus
            ' one, Html_Response_E is returned.
            If lngPositionNumCom = -1 Or lngPositionDateCom = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The number field must be first and the date field second. For example, fields
            ' DateCom, NumCom, Regle give positions 1 and 0 and the D message, while NumCom,
            ' DateCom, Regle give 0 and 1 and pass. With three fields, this leaves the boolean
            ' field third.
            If lngPositionNumCom <> 0 Or lngPositionDateCom <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only this path sets the score; the four failure paths above return an Ok state with
            ' a message and no score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch objException As Exception
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_test_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objNewWindowsApplicationException
        End Try

        ' The Ok marker passed to FinTrace separates a passing grade from the failure paths, which
        ' pass their message key.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "Post test"

    ''' <summary>
    '''  Toutes les actions à réaliser après le démarrage de la vérification du résultat. En cas d'erreur lors de ce code une exception de type <see cref="WindowsApplicationException" /> sera lancée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Dim ret As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

#Region "Partie SI"

            ' Initialise les objets
            ret = My.Component.TestComplete.CommonTasks
            ' When the shared tasks fail, the phase stops before parameters are restored; only a
            ' None state triggers an attempt to close files in the working folder.
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ret.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim retClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If that closing attempt itself fails, its state replaces the original None
                    ' state in what the caller sees.
                    If retClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return retClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

#End Region

#Region "Partie AU"

            ' The database parameters and, after the Access files are closed, the user parameters
            ' are restored from the values PreInit saved in userParameters.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' The working file is found through the same resource key into Paths that Init used to
            ' open it.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' A non-Ok state from closing other files stops the phase before user parameters are
            ' restored and the working folder is cleared.
            ret = My.Component.TestComplete.CloseOtherFiles()
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Files left in the working folder are closed after parameters are restored, so
            ' finalTasks receives a folder with nothing still held open by this run.
            ret = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If ret.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ret
            End If

            ' Receives the same working folder that PreInit emptied and Init copied into, which
            ' ends this unit's use of that folder.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

#End Region

        Catch objWindowsApplicationException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch objException As Exception
            Dim objNewWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objException)
            objNewWindowsApplicationException.ErrorNumber = CInt(enuExceptionNumber.AU1x8202_testcomplete_error)
            Trace.TraceError("Error : " & objNewWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objNewWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' On success the base class decides the final state of the post-test phase.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
