' Drives one Word exercise through the plugin lifecycle and scores it in Test. PreInit checks the
' application, empties the working folder, runs common setup and captures the user's options into
' userParameters. Init copies the source document into the working folder, writes those options
' into it, and sets the view. PreTest prepares and activates Word, and Test scores the active
' document 0 or 100. Every phase wraps unexpected exceptions in a WindowsApplicationException
' carrying its own error number, and closes its trace on each exit path.
Imports word = Microsoft.Office.Interop.Word
Imports System.Windows.Automation
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU3x8119
    Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Set by PreInit and read by Init, so PreInit must complete before Init; until then it is
    ''' Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        Me.document = Nothing
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Views the base pioPaths as Paths; CType throws InvalidCastException if pioPaths holds an
    ''' object of another type.
    ''' </summary>
    Protected Overloads Property Paths As Paths
        Get
            Return CType(Me.pioPaths, Paths)
        End Get
        Set(value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Protected Interface"

    ''' <summary>
    ''' Any failed step stops the phase before MyBase.PreInit, so the base state is only returned
    ''' after the application check, folder cleanup, common tasks and option capture all succeed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim resultat As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok application check is passed straight back to the caller, and the working
            ' folder is left untouched.
            If resultat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultat
            End If

            'Supprime tous les fichiers dans le dossier de travail
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources, False))

            My.Component.PreInit.CommonTasks(
                Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des options utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch excBase As Exceptions.WindowsApplicationException
            ' Exceptions already wrapped by a lower layer are rethrown as is, keeping their stack
            ' trace and their own error number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch exc As Exception
            ' Any other exception is wrapped once, tagged with this phase's error number and
            ' logged before it is thrown.
            Dim excBase As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), exc)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", excBase.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw excBase

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The working folder was emptied in PreInit, so the copy here must come first, before the
    ''' options are saved and the view is set on the working copy.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Copie le document dans le dossier de travail sur le poste du stagiaire
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {
                     .SourceFolder = Paths.SourceFilePath,
                     .DestinationFolder = Paths.WorkingFolder(Me.Resources)})

            'Sauvegarde des options utilisateur dans le document de l'AU
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Positionne les paramètres de fenêtre
            My.Component.Init.ManageInitialView(Me.Paths)

            'Final_Init tasks initialisation
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch excBase As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exc As Exception
            Dim excBase As New Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), exc)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_Init_Error
            Trace.TraceError(String.Concat("Error : ", excBase.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw excBase

        Finally


        End Try

        ' Reached only when all the steps above succeeded; a failure leaves through one of the
        ' Catch blocks instead.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds no work of its own beyond the trace calls and the shared exception handling, and
    ''' returns the base InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Try
        Catch excBase As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exc As Exception
            Dim excBase As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exc)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_InitComplete_Error
            Trace.TraceError("Error : " & excBase.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw excBase

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim resultat As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            ' A non-Ok result from the common pre-test tasks is returned as is, and Word is not
            ' activated.
            If resultat.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultat
            End If

            'Active une fenêtre du processus Microsoft.Office.Interop.Word.exe (celle activée en l'occurence si plusieurs en cours)
            My.Component.ApplicationManager.Activate()

        Catch excBase As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exc As Exception
            Dim excBase As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exc)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_PreTest_Error
            Trace.TraceError("Error : " & excBase.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw excBase

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The grading outcome travels in result, while the return value stays Ok for each graded case;
    ''' only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' Assigned before the Try, so the caller's variable holds a fresh Result even if a check
        ' below throws.
        result = New Interfaces.AssignedUnit.Result

        Try
            ' With no document open there is nothing to grade, so the score is 0 with the SRF
            ' message.
            If My.Component.ApplicationManager.Application.Documents.Count = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Word reports an empty Path for a document that has never been saved, so only an
            ' unsaved active document passes this check.
            If My.Component.ApplicationManager.Application.ActiveDocument.Path <> String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The checks run in a fixed order and the first match sets the message; for example, a
            ' saved document that is also template-like gets message B, not C.
            If isBasedOnTemplate(My.Component.ApplicationManager.Application.ActiveDocument) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only a document that is open, unsaved and not template-like reaches the full score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch excBase As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exc As Exception
            Dim excBase As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exc)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_Test_Error
            Trace.TraceError("Error : " & excBase.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw excBase

        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "Private Interface"

    ''' <summary>
    ''' Returns True when the document is not a plain Word document, or when it has exactly two
    ''' content controls, one plain-text and one group. A text and a group control give True; two
    ''' text controls give False; text, group and a third control give False, because the count must
    ''' be exactly 2.
    ''' </summary>
    Private Function isBasedOnTemplate(ByVal document As Microsoft.Office.Interop.Word.Document) As Boolean

        Dim pathTemplate As String = String.Empty

        ' Both flags are local and start False on each call, so only the controls of this document
        ' can set them.
        Dim isContentControlText As Boolean = False ' 1er zone de contrôle de contenu texte
        Dim isContentControlCombo As Boolean = False

        TraceHelp.DebutTrace(Me.GetType().ToString(), "isBasedOnTemplate")
        Try
            'sinon le document serait basé sur un modèle type 'modèle de base(normal.dotm)' 
            If document.Type <> Microsoft.Office.Interop.Word.WdDocumentType.wdTypeDocument Then
                ' Any type other than wdTypeDocument, such as a template, counts as template-based
                ' without looking at the content controls.
                TraceHelp.FinTrace(Me.GetType().ToString(), "isBasedOnTemplate", "True")
                Return True
            End If

            'Travail effectué sur la base d'un document créé depuis le modèle donné en exemple (cf ressource), Question 1.
            If document.ContentControls.Count = 2 Then
                'Controle de contenu:  ID:= "zone de texte"
                For Each insertion As Microsoft.Office.Interop.Word.ContentControl In document.ContentControls
                    ' Each control is checked against both types, so a single pass over the two
                    ' controls can set both flags.
                    If insertion.Type = Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlText Then
                        isContentControlText = True
                    End If

                    If insertion.Type = Microsoft.Office.Interop.Word.WdContentControlType.wdContentControlGroup Then
                        isContentControlCombo = True
                    End If
                Next

                ' Both kinds must be present; two controls of the same kind leave one flag False
                ' and fall through to False.
                If isContentControlText And isContentControlCombo Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "isBasedOnTemplate", "True")
                    Return True
                End If
            End If

        Catch excBase As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "isBasedOnTemplate")
            Throw
        Catch ex As System.Exception
            Dim excBase As New WindowsApplicationException(String.Concat("Une erreur est survenue durant l'appel de la fonction isBasedOnTemplate"), ex)
            excBase.ErrorNumber = enuExceptionNumber.AU3x8119_isBasedOnTemplate_Error
            Trace.TraceError("Error : " & excBase.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "isBasedOnTemplate")
            Throw excBase

        End Try
        ' Reached when neither the type check nor the content-control check matched.
        TraceHelp.FinTrace(Me.GetType().ToString(), "isBasedOnTemplate", "False")
        Return False
    End Function

#End Region

#Region "Member"
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' One consecutive value per phase and helper, assigned to ErrorNumber on the exception that
    ''' the matching method wraps.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8119_PreInit_Error = 74521344
        AU3x8119_Init_Error = 74521345
        AU3x8119_InitComplete_Error = 74521346
        AU3x8119_PreTest_Error = 74521347
        AU3x8119_Test_Error = 74521348
        AU3x8119_TestComplete_Error = 74521349
        AU3x8119_isBasedOnTemplate_Error = 74521350
    End Enum
#End Region

End Class
