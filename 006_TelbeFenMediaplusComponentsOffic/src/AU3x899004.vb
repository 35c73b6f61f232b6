' Runs one HTML-based assigned unit: it shows a page with an embedded animation, copies and
' extracts that animation's files into a working folder, scores the learner from variables read
' out of the animation, and then cleans up. PreInit checks that the page exists and creates the
' shared HTML container. Init fills the working folder and points that container at the page, so
' it relies on PreInit having created the container. Test queries the animation inside the
' container, and TestComplete closes the window, empties the working folder and closes the
' container. Each phase closes its trace before returning or throwing, passes
' WindowsApplicationException through unchanged, and wraps any other exception that reaches its
' outer handler with a phase-specific error number.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

''' <summary>
''' Each phase override ends by returning the base implementation's state on its normal path, except
''' Test, which builds its own Ok state.
''' </summary>
Friend Class AU3x899004
    Inherits AssignedUnitModel

#Region "Propriétés / Properties"

    ''' <summary>
    ''' Type de l'Unité Affectée.
    ''' </summary>
    ''' <value>Type de l'Unité Affectée</value>
    ''' <returns>Type de l'Unité Affectée</returns>
    ''' <remarks>Cette propriété doit être obligatoirement implantée.</remarks>
    Public Overrides ReadOnly Property Type As enuAuType
        Get
            ' Marks the unit as HTML-based, matching the HTML container that PreInit creates and
            ' Test reads from.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            '<Begin_Guid>
            ' Clé pour CID de la publication
            Return New System.Guid()
            '<End_Guid>

        End Get
    End Property

#End Region

#Region "Déclaration des variables internes / Private variables declaration"

    ''' <summary>
    ''' Because this property uses Shadows rather than Overrides, only code that reaches the object
    ''' as this class goes through pioPaths here; code holding it as the base type gets the base
    ''' member instead.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes / Methods"

    ''' <summary>
    ''' Procédure permettant la pré-initialisation de l'unité affectée.
    ''' </summary>
    ''' <remarks>
    ''' Appelée par l'ordonnanceur du FrameWork avant la phase d'initialisation. Cette méthode sert à vérifier la
    ''' disponibilité des ressources extérieures à la méthode Init (présence de documents requis, logiciels...)
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        ' The helper is used only to build the page URL.
        Dim lComon As TOOLS.Common = New TOOLS.Common
        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The URL is BaseAnimatedAusUri with the unit's reference value and the container file
            ' name appended as further segments; Init later gives the container this same URL, so
            ' the two calls must stay in step.
            Dim loReadyState = My.Component.PreInit.IsHtmlFileExist(lComon.CombineUrl(Paths.BaseAnimatedAusUri,
                                           {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
            ' Any state other than Ok goes straight back to the caller, and the HTML container is
            ' not created in that case.
            If Not loReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then
                TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return loReadyState
            End If

            'Initialize the html container
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A framework exception is rethrown as it is, so it keeps its own error number; only
            ' the trace is closed first.
            Throw
        Catch ex As Exception
            ' Every other failure is wrapped so the caller receives one exception type carrying
            ' this phase's error number, with the original as the inner exception.
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_PreInit_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lNewException
        End Try
        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the page exists and the container has been created.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Procédure d'initialisation de l'unité affectée.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim lComon As TOOLS.Common = New TOOLS.Common
        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim loExerciceContainer As FolderInfos
        Dim loFileInfos As FileInfos
        Try

            loExerciceContainer = New FolderInfos

            'Paramétrage de l'élément loExerciceContainer
            loExerciceContainer.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
            ' The same reference value names both this destination subfolder and the URL segment
            ' that is handed to the container below.
            loExerciceContainer.DestinationFolder = System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            'Création de l'élément FileInfo
            loFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Ajout du fichierInfos à la liste
            loExerciceContainer.FileInfosList.Add(loFileInfos)

            'Copie et extraction des fichiers dans le répertoire cible
            FileSystem.FileCopy(loExerciceContainer)
            ' Extraction reads the archive from the source folder rather than from the copy just
            ' made, and unpacks it into the same destination folder.
            FileSystem.ExtractFile(System.IO.Path.Combine(loExerciceContainer.SourceFolder, Resources.GetStringValue("File_SourceName_1")), loExerciceContainer.DestinationFolder, True)

            'Affecter le chemin du contenu HTML
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(lComon.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))


        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_Init_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lNewException
        Finally
            ' Finally runs on success and after either catch, so these references are released
            ' even when an exception is rethrown.
            loExerciceContainer = Nothing
            loFileInfos = Nothing
            lComon = Nothing
        End Try

        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try block is empty, so neither catch can run and the method only traces and returns
        ' the base state.
        Try

        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_InitComplete_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lNewException
        End Try

        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try block is empty here as well, so this phase adds only tracing around the base
        ' call.
        Try

        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_PreTest_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lNewException
        End Try
        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Result) As ReadyState

        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Whatever Result the caller passed in is replaced. The score is all or nothing: 100
            ' when the animation's Bravo variable converts to True through CBool, and 0 otherwise,
            ' so no partial score is ever set.
            result = New Result

            ' Non défini dans le MES, mais j'utilise le fait que Bravo vaille 1 pour évaluer si la bonne réponse a été choisie.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"Bravo"})), 100, 0)

            ' NoCheck is read only when the score is not 100: it only matters on the failure
            ' path, where it picks message A or message B.
            Dim bNoCheckBoxZone As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"NoCheck"}))
            ' Holds the list of items read back from the animation, which is inserted into the
            ' feedback message.
            Dim strItems As String

            ' Tests ok
            If result.Score = 100 Then
                ' On success the checked items are read. If InvokeMember returned Nothing,
                ' ToString would throw, and the general catch would wrap that as the Test error.
                strItems = (My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsChecked"})).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strItems)
            Else ' Tests faux
                ' On failure the items that were not checked are read, and they are HTML-encoded
                ' before going into the message.
                strItems = (My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", {"ItemsNotChecked"})).ToString()

                ' Aucune case à cocher?
                If bNoCheckBoxZone Then
                    ' With NoCheck true, for example when Bravo gives 0 and NoCheck gives 1, the A
                    ' response text is used.
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItems))
                Else ' Au moins une case à cocher obligatoire
                    ' With NoCheck false, the B response text is used instead.
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItems))
                End If
            End If


        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_Test_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lNewException
        End Try
        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Ok is returned even when the score is 0; the caller sees the outcome only through
        ' result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        ' Built up front but filled in and returned only if the cleanup below fails.
        Dim lMessageBoxContent As New MessageBoxContent
        TOOLS.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' This inner catch takes every exception, WindowsApplicationException included, from
            ' closing the window or emptying the folder, and turns it into a request for manual
            ' action instead of an error.
            Try
                'Fermeture  de l'unité affectée.
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                'Suppression du script exécutable et nettoyage du répertoire de travail
                FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch ex As Exception
                'Faire apparaitre le message de fermeture
                lMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                lMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                lMessageBoxContent.Buttons = MessageBoxButtons.OK
                lMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning here skips CloseHtmlContainer, so the container stays open while the
                ' user deals with the dialog.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, lMessageBoxContent)
            End Try

            ' Reached only after cleanup has succeeded; a failure here goes to the outer handlers
            ' and is wrapped as the TestComplete error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch lWindowsApplicationException As WindowsApplicationException
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lNewException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lNewException.ErrorNumber = enuExceptionNumber.AU3x899004_TestComplete_Error
            Trace.TraceError("Error : " & lNewException.ToString)
            TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lNewException
        End Try

        TOOLS.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returned only after the window, the working folder and the container have all been dealt
        ' with.
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' Holds one code per phase, in consecutive values. Each is set as ErrorNumber when its phase
    ''' wraps an exception that is not a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x899004_PreInit_Error = 74522337
        AU3x899004_Init_Error = 74522338
        AU3x899004_InitComplete_Error = 74522339
        AU3x899004_PreTest_Error = 74522340
        AU3x899004_Test_Error = 74522341
        AU3x899004_TestComplete_Error = 74522342
    End Enum

End Class
