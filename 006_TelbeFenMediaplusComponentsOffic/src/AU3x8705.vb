' Grades one Word exercise that asks the user to set up an envelope. The lifecycle methods run in
' the order PreInit, Init, InitComplete, PreTest, Test and TestComplete, and each returns a
' ReadyState that ends the phase early when a helper reports anything but Ok. PreInit saves the
' user's settings into userParameters, and TestComplete later restores them. Init opens a working
' copy of the exercise file into the document field, which PreTest checks and Test reads. Test
' runs a fixed chain of envelope checks and scores 0 with the message of the first one that fails,
' or 100 when all pass. Every phase rethrows WindowsApplicationException unchanged and wraps any
' other exception with that phase's own error number.
Imports Microsoft.office.interop
Imports TelbeFen.Mediaplus.Client

''' <summary>
''' Relies on the base class for the pioPaths storage and for the ReadyState each phase returns when
''' it finishes without an early exit.
''' </summary>
Friend Class AU3x8705
    Inherits AssignedUnitModel

#Region " Enums "
    ''' <summary>
    ''' Holds one error number per lifecycle phase, set on the wrapping exception so that a logged
    ''' failure shows which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8705_PreInit_Error = 74521938
        AU3x8705_Init_Error = 74521939
        AU3x8705_InitComplete_Error = 74521940
        AU3x8705_PreTest_Error = 74521941
        AU3x8705_Test_Error = 74521942
        AU3x8705_TestComplete_Error = 74521943
    End Enum

    ''' <summary>
    ''' Outcome of probing one envelope range: EXISTING when the range could be read, MISSING for
    ''' one specific COM error code, and INCORRECT for any other COM error.
    ''' </summary>
    Private Enum enuEnvelopeAddressState
        MISSING
        INCORRECT
        EXISTING
    End Enum
#End Region 'Enums

#Region " Variables privées "
    ''' <summary>
    ''' PreInit fills this field, Init hands it to SaveParamDocument, and TestComplete passes it to
    ''' both restore calls. PreInit must therefore succeed first, or those calls receive Nothing.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Init sets this field when the working copy opens, PreTest checks it and Test reads its
    ''' envelope. Test's Finally clears it, so Test needs Init to run again before it can be called
    ''' a second time.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region 'Variables privées

#Region " Propriétés publiques "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
#End Region 'Propriétés publiques

#Region " Propriétés protégées "
    ''' <summary>
    ''' Shadows the base property with a typed view of the same pioPaths storage, so a value set
    ''' here or in the base class is seen by both.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region 'Propriétés protégées

#Region " Méthodes protégées "
    ''' <summary>
    ''' Stops at a non-Ok application check and otherwise empties the working folder, runs the
    ''' common tasks, saves the user's settings and returns the base result.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim oReturnValue As Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state here returns before the working folder is emptied or any settings are
            ' saved, which leaves userParameters unset.
            oReturnValue = My.Component.PreInit.IsValidApplication(Resources)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturnValue
            End If

            'effacer répertoire de travail
            Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

            'Paramètres communs
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Sauvegarde des options de l'utilisateur 
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            ' Exceptions that are already of the application type pass through unchanged and keep
            ' their own error number; only the trace is closed. Every phase below uses this same
            ' pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            ' Any other exception is wrapped with the PreInit number and logged with
            ' Trace.TraceError before it is thrown.
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_PreInit_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 into the working folder under
    ''' File_DestinationName_1 and opens that copy rather than the source. It then activates the
    ''' copy, applies the initial view, saves the document settings and runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Plugin.Base.Component.FileInfos
        Try

            Dim oFoldersInfos As New Plugin.Base.Component.FolderInfos
            '- source folder
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            '- destination folder
            oFoldersInfos.DestinationFolder = Paths.WorkingFolder(Resources)


            ' Holds a single source and destination pair. The destination name is used again below
            ' and in PreTest to build the working file path, so all three uses must name the same
            ' file.
            oFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before Documents.Open below, which opens the file at the
            ' destination path.
            Plugin.Base.Component.FileSystem.FileCopy(oFoldersInfos)

            'ouverture du fichier de l'unité
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'activer le document de travail
            document.Activate()

            'affichage de la view
            My.Component.Init.ManageInitialView(Paths)

            'paramètres communs à tous les documents actifs
            My.Component.Init.SaveParamDocument(userParameters)

            'tâches finales
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_Init_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oApplicationException
        Finally
            oFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the document that Init just activated: it sets the default envelope size, switches
    ''' mail merge to mailing labels, sets the default label name and saves the file.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' With no document open, the settings and the save are skipped and the base result is
            ' returned.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then

                'enveloppe
                My.Component.ApplicationManager.Application.ActiveDocument.Envelope.DefaultSize = Resources.GetStringValue("Var_DefaultEnvelopeSize")

                'publipostage
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdMailingLabels

                'étiquette
                My.Component.ApplicationManager.Application.MailingLabel.DefaultLabelName = Resources.GetStringValue("Var_DefaultLabelName")

                'sauvegarde du document
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_InitComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Returns the first non-Ok state, so each later check runs only after the earlier ones pass.
    ''' The order is: common tasks, activating the application, locating the working document,
    ''' confirming it is active, checking the view, and requiring a bookmark named e01.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim oReturnValue As Plugin.Base.AssignedUnit.ReadyState

            'Paramètres communs
            oReturnValue = My.Component.PreTest.CommonTasks(Resources)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturnValue
            End If

            'activer l'application
            My.Component.ApplicationManager.Activate()

            'document
            oReturnValue = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetDocument receives the document field and the working file path built from the
            ' same destination name that Init used.
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturnValue
            End If

            'doc actif
            oReturnValue = My.Component.PreTest.IsDocumentActive(Resources, document)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturnValue
            End If

            'vue incorrecte
            oReturnValue = My.Component.PreTest.ViewIncorrect(Resources)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturnValue
            End If

            'marque-page
            oReturnValue = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01"})
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturnValue
            End If

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_PreTest_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Fills result with a score and a message. Every grading outcome, pass or fail, returns Ok, so
    ''' only an exception signals a problem with the check itself. The first failing check wins, in
    ''' this order: address missing (SRF), either range unreadable (E), address text (B), return
    ''' address (C), application user address (D), envelope size (F).
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim oEnvelope As Microsoft.Office.Interop.Word.Envelope = Nothing
        Dim enSenderState As enuEnvelopeAddressState
        Dim enReceiverState As enuEnvelopeAddressState
        Dim sEnveloppe As String = String.Empty
        ' Holds a carriage return alone, the character Word uses to end paragraphs in range text;
        ' the expected address below puts it between lines.
        Dim cCrLf As Char = Convert.ToChar(13)

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before the Try block, so the caller gets a fresh object even
        ' when an exception is thrown.
        result = New Plugin.Interfaces.AssignedUnit.Result
        Try

            'récupérer enveloppe et état de l'adresse 
            oEnvelope = document.Envelope
            ' The first state comes from the Address range and the second from ReturnAddress.
            ' Probing them here means the later Text reads only touch ranges that were read
            ' without a COM error.
            enSenderState = GetAddressState(oEnvelope, False)
            enReceiverState = GetAddressState(oEnvelope, True)

            'pas d'adresse de l'enveloppe
            If enSenderState = enuEnvelopeAddressState.MISSING Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'adresse de l'enveloppe(es) incorrecte(es)
            If enSenderState = enuEnvelopeAddressState.INCORRECT Or enReceiverState = enuEnvelopeAddressState.INCORRECT Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'tester contenu destinataire
            'on avance d'une ligne si demandé
            If CBool(Resources.GetStringValue("Var_EnvelopeEmptyLine")) Then
                ' When Var_EnvelopeEmptyLine is True, an empty line goes before the town. For
                ' example, Name, 1 Street and Town give Name CR 1 Street CR CR Town; the Else
                ' branch gives Name CR 1 Street CR Town. CBool throws on text that is not a
                ' boolean form, and that ends as a Test error.
                sEnveloppe = Resources.GetStringValue("Var_EnvelopeName") & cCrLf & Resources.GetStringValue("Var_EnvelopeAddress") & cCrLf & cCrLf & Resources.GetStringValue("Var_EnvelopeTown")
            Else
                sEnveloppe = Resources.GetStringValue("Var_EnvelopeName") & cCrLf & Resources.GetStringValue("Var_EnvelopeAddress") & cCrLf & Resources.GetStringValue("Var_EnvelopeTown")

            End If

            ' The comparison ignores case through ToLower, so Town and TOWN match. Any difference
            ' in spacing or line breaks still fails with message B.
            If oEnvelope.Address.Text Is Nothing OrElse oEnvelope.Address.Text.ToLower() <> sEnveloppe.ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'pas d'adressage:
            'étudiant voulait : pas d'adressage + adresse expéditeur
            'on a bien ici pas d'adresse de destinataire et adresse expéditeur
            If enReceiverState = enuEnvelopeAddressState.MISSING OrElse oEnvelope.ReturnAddress.Text Is Nothing OrElse oEnvelope.ReturnAddress.Text.ToLower() <> CStr(Resources.GetStringValue("Var_EnvelopeUser")).ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'test adresse utilisateur
            'on teste le menu outils / options / utilisateur
            'on ne teste pas le menu outils / options / utilisateur
            If My.Component.ApplicationManager.Application.UserAddress.ToLower() = CStr(Resources.GetStringValue("Var_EnvelopeUser")).ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'test taille
            If oEnvelope.DefaultSize <> Resources.GetStringValue("Var_EnvelopeSize") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'si on a passé tous les tests c'est gagné
            result.Score = 100
            ' Reached only after every check above has passed.
            result.Message = Resources.HtmlWellDone

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_Test_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oApplicationException
        Finally
            ' Runs on every exit, early returns included, so after Test the field no longer refers
            ' to the Word document.
            document = Nothing
            oEnvelope = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order, returning the first non-Ok state. The
    ''' order is: document settings, working file, other files, application settings, everything in
    ''' the working folders, then final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim oReturnValue As Plugin.Base.AssignedUnit.ReadyState

            'Paramètres communs
            oReturnValue = My.Component.TestComplete.CommonTasks(Resources)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'fermer tous les fichiers du répertoire de travail si on n'a pas geré le ko précédemment
                If oReturnValue.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oresultat As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If oresultat.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Return oresultat
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturnValue
            End If

            'Restauration des options de l'utilisateur 
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'fermeture du document de travail
            My.Component.TestComplete.CloseWorkingFile(Resources)

            'fermeture des autres documents
            oReturnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Document settings were restored while the working file was still open. Application
            ' settings are restored only after the other files close with Ok.
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturnValue
            End If

            'restauration des paramètres de l'application
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermer tous les fichiers du répertoire de travail
            oReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' On the normal path the working folders are closed here; the None branch above is the
            ' only other place this call runs.
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturnValue
            End If

            'tâches finales
            oReturnValue = My.Component.TestComplete.FinalTasks(Resources)
            If oReturnValue.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturnValue
            End If

        Catch oApplicationException As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch oException As Exception
            Dim oApplicationException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            oApplicationException.ErrorNumber = enuExceptionNumber.AU3x8705_TestComplete_Error
            Trace.TraceError("Error : " & oApplicationException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oApplicationException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region 'Méthodes protégées

#Region " Fonctions privées "
    ''' <summary>
    ''' Retourne l'état de l'adresse spécifiée
    ''' </summary>
    ''' <param name="envelope"></param>
    ''' <param name="isReturnAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAddressState(ByVal envelope As Microsoft.Office.Interop.Word.Envelope, ByVal isReturnAddress As Boolean) As enuEnvelopeAddressState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "GetAddressState")
        ' Probes one range by reading the property alone and never uses the Range object it gets.
        ' A normal read gives EXISTING, the COM error code tested below gives MISSING, any other
        ' COM error gives INCORRECT, and exceptions of other types reach the caller.
        Try
            ' True reads ReturnAddress and False reads Address.
            If isReturnAddress Then
                Dim oTemp As Microsoft.Office.Interop.Word.Range = envelope.ReturnAddress
            Else
                Dim oTemp As Microsoft.Office.Interop.Word.Range = envelope.Address
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetAddressState")

            Return enuEnvelopeAddressState.EXISTING
        Catch oException As Runtime.InteropServices.COMException
            If oException.ErrorCode = -2146822436 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetAddressState")
                Return enuEnvelopeAddressState.MISSING
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "GetAddressState")
                Return enuEnvelopeAddressState.INCORRECT
            End If
        End Try
    End Function
#End Region 'Fonctions privées

End Class
