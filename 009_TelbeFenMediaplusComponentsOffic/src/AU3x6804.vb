' Checks how the headers and footers in sections 1 and 2 of a Word document were edited, and
' records a score of 0 or 100 with a feedback message in a Result. The class overrides the base
' phases PreInit, Init, InitComplete, PreTest, Test and TestComplete. These phases share two
' fields: user parameters saved in PreInit and restored in TestComplete, and the Word document
' opened in Init and released at the end of Test. PreTest runs a chain of checks and returns the
' first ReadyState that is not Ok. Test then applies its rules in a fixed order, and the first
' rule that fails chooses the message. In each phase's Try block, a WindowsApplicationException is
' rethrown unchanged and any other exception is wrapped with a number from enuExceptionNumber.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word
Imports Microsoft.Office.Interop


''' <summary>
''' Assigned unit whose phases are called through the AssignedUnitModel overrides. Init must run
''' before PreTest and Test, because both read the document field that Init opens. PreInit must run
''' before Init and TestComplete, because they use the userParameters it saves.
''' </summary>
Friend Class AU3x6804
    Inherits AssignedUnitModel

#Region "Membres privés"
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit. Passed to SaveParamDocument in Init, and to
    ''' RestoreParamDocument and RestoreUserParameters in TestComplete, so it must be set before
    ''' those calls.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set when Init opens the working copy. PreTest and Test read it, and the Finally block of
    ''' Test sets it back to Nothing, so any later read of this field sees Nothing.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
    ''' <summary>
    ''' Character 13. Removed from Range.Text before the emptiness and equality checks, so a header
    ''' or footer holding only paragraph marks compares as empty.
    ''' </summary>
    Private CARRIAGE_RETURN As Char = Convert.ToChar(13)
#End Region

#Region "Types privés"
    'Type des objets pouvant être présent dans le header
    Private Enum TypeObjet
        Aucun = 0
        ContentControl = 1
        Field = 2
        Shape = 3
    End Enum

    ''' <summary>
    ''' One number per method that wraps unexpected exceptions, so the ErrorNumber on a logged
    ''' WindowsApplicationException shows which phase or check failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x6804_PreInit_Error = 22372393
        AU3x6804_Init_Error = 22372394
        AU3x6804_InitComplete_Error = 22372395
        AU3x6804_PreTest_Error = 22372396
        AU3x6804_Test_Error = 22372397
        AU3x6804_TestComplete_Error = 22372398
        AU3x6804_RecupFooter_Error = 22372399
        AU3x6804_RecupHeader_Error = 22372400
        AU3x6804_ContentHeaderOK_Error = 22372401
        AU3x6804_TextChangeHeaderOK_Error = 22372402
        AU3x6804_TextAlignOK_Error = 22372403
    End Enum
#End Region

#Region "Constructeur"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property


    ''' <summary>
    ''' Hides the base Paths member with Shadows. Both accessors go straight to pioPaths, so every
    ''' Me.Paths call in this class reads and writes that field.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Paths = pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes privées"

#Region "RecupHeader"
    ''' <summary>
    ''' Builds the list of headers checked by ContentHeaderOK. The primary headers of sections 1 and
    ''' 2 always come first. When odd and even pages differ, the even-page headers of sections 1 and
    ''' 2 are added after them, giving 4 entries instead of 2.
    ''' </summary>
    Private Function RecupHeader(ByVal document As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Dim header1, header2, header3, header4 As Microsoft.Office.Interop.Word.HeaderFooter
        header1 = Nothing
        header2 = Nothing
        header3 = Nothing
        header4 = Nothing

        RecupHeader = New List(Of Microsoft.Office.Interop.Word.HeaderFooter)
        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupHeader")

        Try
            'Récupérer les 2 HeaderFooters
            header1 = document.Sections.Item(1).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            ' Sections.Item(2) needs the document to have at least two sections. If it has fewer,
            ' the exception is wrapped with the RecupHeader_Error number.
            header2 = document.Sections.Item(2).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            'Add dans la collection
            RecupHeader.Add(header1)
            RecupHeader.Add(header2)

            'On test si les pages différentes ne sont pas cochées
            If document.PageSetup.OddAndEvenPagesHeaderFooter <> 0 Then
                ' Added only when OddAndEvenPagesHeaderFooter is nonzero. When that option is off,
                ' the even-page headers are not part of the page layout, so the list keeps just
                ' the two primary headers.
                header3 = document.Sections.Item(1).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                header4 = document.Sections.Item(2).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                RecupHeader.Add(header3)
                RecupHeader.Add(header4)

            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupHeader")

        Catch ex As Exceptions.WindowsApplicationException
            ' Already wrapped by a deeper call, so the exception is rethrown as is to keep its
            ' original ErrorNumber. The end of the trace is still written first.
            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupHeader")
            Throw

        Catch ex As Exception
            ' Any other failure is wrapped with this method's own error number, logged through
            ' Trace.TraceError, and closed in the trace before it is thrown.
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupHeader du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_RecupHeader_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupHeader")
            Throw wae

        End Try

    End Function
#End Region

#Region "RecupFooter"
    ''' <summary>
    ''' Same structure as RecupHeader but reads Footers. It returns the two primary footers, plus
    ''' the two even-page footers when odd and even pages differ. Test uses this list to reject any
    ''' footer with extra content.
    ''' </summary>
    Private Function RecupFooter(ByVal document As Microsoft.Office.Interop.Word.Document) As List(Of Microsoft.Office.Interop.Word.HeaderFooter)

        Dim footer1, footer2, footer3, footer4 As Microsoft.Office.Interop.Word.HeaderFooter
        footer1 = Nothing
        footer2 = Nothing
        footer3 = Nothing
        footer4 = Nothing

        RecupFooter = New List(Of Microsoft.Office.Interop.Word.HeaderFooter)
        TraceHelp.DebutTrace(Me.GetType.ToString, "RecupFooter")

        Try
            'Récupérer les 2 HeaderFooters
            footer1 = document.Sections.Item(1).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            footer2 = document.Sections.Item(2).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            'Add dans la collection
            RecupFooter.Add(footer1)
            RecupFooter.Add(footer2)

            'On test si les pages différentes ne sont pas cochées
            If document.PageSetup.OddAndEvenPagesHeaderFooter <> 0 Then
                footer3 = document.Sections.Item(1).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                footer4 = document.Sections.Item(2).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
                RecupFooter.Add(footer3)
                RecupFooter.Add(footer4)

            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupFooter")

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupFooter")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction RecupFooter du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_RecupFooter_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "RecupFooter")
            Throw wae

        End Try

    End Function
#End Region

#Region "Vérifier s'il y a du contenu dans le header"
    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning as soon as any header from RecupHeader holds
    ''' at least one field, content control or shape. It returns Ok only when all of them hold none.
    ''' The first offending header stops the loop.
    ''' </summary>
    Private Function ContentHeaderOK(ByVal rscManager As Client.Plugin.Base.V1.ResourceManager, _
                                ByVal document As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim listeHeaders As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "ContentHeaderOK")

        Try

            'On recup les header from document 
            listeHeaders = Me.RecupHeader(document)

            'Dans le cas ou le header en génerale contient un field, mais aussi tous autres objets, ou en general
            For Each header As Microsoft.Office.Interop.Word.HeaderFooter In listeHeaders
                ' VB Or does not short-circuit, so all three counts are read for every header. If
                ' any one of those reads fails, the whole check goes to the Catch block.
                If (header.Range.Fields.Count >= 1 Or header.Range.ContentControls.Count >= 1 Or header.Shapes.Count >= 1) Then
                    'Lancer le message
                    With msg
                        .Message = rscManager.GetStringValue("General_Message_D")
                        .Title = rscManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "ContentHeaderOK", "ShowDialogAndStartAgain")
                    ' The MessageBoxContent filled above travels inside the ReadyState. The
                    ' caller, not this method, decides how to show it.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If
            Next header

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentHeaderOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "ContentHeaderOK")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentHeaderOK du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_ContentHeaderOK_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "ContentHeaderOK")
            Throw wae

        End Try

    End Function
#End Region

#Region "Vérifier s'il y a du texte dans le champ header 1"
    ''' <summary>
    ''' Requires exactly one paragraph in the section 1 primary header, and its text, with carriage
    ''' returns removed, must equal the Var_TextHeader resource. The section 2 even-page header must
    ''' be empty with one paragraph. For example, a header1 text of the resource value followed by
    ''' two paragraph marks strips to an equal string but has Paragraphs.Count 2, so it fails.
    ''' </summary>
    Private Function TextChangeHeaderOK(ByVal rscManager As Client.Plugin.Base.V1.ResourceManager, _
                                ByVal document As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim header1 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim header4 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TextChangeHeaderOK")


        Try

            'On recup les header from document 
            header1 = document.Sections.Item(1).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            ' The even-page header is read whether or not the odd and even pages option is set. It
            ' is checked for emptiness here; Test checks its LinkToPrevious flag later.
            header4 = document.Sections.Item(2).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)
            'Dans le cas ou le header en génerale contient un field, mais aussi tous autres objets, ou en general
            If header1.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) = String.Empty Or _
               header1.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> Me.Resources.GetStringValue("Var_TextHeader") Or _
               header1.Range.Paragraphs.Count <> 1 Or _
               header4.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> String.Empty Or _
               header4.Range.Paragraphs.Count <> 1 Then
                'Lancer le message
                With msg
                    .Message = rscManager.GetStringValue("General_Message_D")
                    .Title = rscManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString(), "TextChangeHeaderOK", "ShowDialogAndStartAgain")
                ' Any one failing condition gives the same warning message as ContentHeaderOK and
                ' TextAlignOK, so the message does not tell which rule failed.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "TextChangeHeaderOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextChangeHeaderOK")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextChangeHeaderOK du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_TextChangeHeaderOK_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextChangeHeaderOK")
            Throw wae

        End Try

    End Function
#End Region


#Region "Vérifier Alignement Text"
    ''' <summary>
    ''' Only the first paragraph of each range is checked. The section 1 primary header must be
    ''' right-aligned and the section 1 primary footer left-aligned; any other alignment returns
    ''' ShowDialogAndStartAgain.
    ''' </summary>
    Private Function TextAlignOK(ByVal rscManager As Client.Plugin.Base.V1.ResourceManager, _
                                ByVal document As Microsoft.Office.Interop.Word.Document) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim msg As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim header1 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim footer1 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TextAlignOK")


        Try
            'On recup les header from document 
            header1 = document.Sections.Item(1).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
            ' Only section 1 is read here. Alignment in section 2 does not affect the result.
            footer1 = document.Sections.Item(1).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

            'Vérifier l'alignement du premier paragraphe du header et du footer
            If header1.Range.Paragraphs.Item(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Or footer1.Range.Paragraphs.Item(1).Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphLeft Then
                'Lancer le message
                With msg
                    .Message = rscManager.GetStringValue("General_Message_D")
                    .Title = rscManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With

                Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                TraceHelp.FinTrace(Me.GetType.ToString(), "TextAlignOK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString, "TextAlignOK", "Ok")
            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextAlignOK")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TextAlignOK du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_TextAlignOK_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TextAlignOK")
            Throw wae

        End Try


    End Function
#End Region


#End Region

#Region "Méthodes publiques"
    ''' <summary>
    ''' Stops at the first step that fails. If IsValidApplication is not Ok, its state is returned
    ''' before the folder is emptied or user parameters are saved, and userParameters stays unset.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim rdsState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Confirmer que le bon logiciel est présent
            rdsState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rdsState
            End If

            'Vider le dossier des résultats s'il existe et qu'il contient des éléments
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.SourceFolder(Me.Resources))

            'Fonction généric classe dans le composant Commun
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Nothing)

            'Sauvegarde des paramètres utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim WAE As Exceptions.WindowsApplicationException
            WAE = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x6804_PreInit_Error

            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded. The base PreInit then provides the final
        ' ReadyState.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under the File_DestinationName_1 resource
    ''' name, opens that copy in Word, and then saves the document parameters. The source file
    ''' itself is never opened.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Dim folders As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim files As Client.Plugin.Base.Component.FileInfos = Nothing

        Try

            'Copier les fichier input vers le dossier de travail
            folders = New Client.Plugin.Base.Component.FolderInfos()
            ' The source is the SourceFilePath property, while the destination is computed from
            ' the resources. The FileInfos entry pairs the source and destination file names.
            folders.SourceFolder = Me.Paths.SourceFilePath
            folders.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)
            files = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(files)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folders)

            'Ouvrir le fichier samples
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The opened copy becomes the active document, so the later view setup and
            ' ActiveDocument-based calls in InitComplete and PreTest act on it.
            Me.document.Activate()

            'Gérer la vue initial du document (page de gauche à afficher)
            My.Component.Init.ManageInitialView(Me.Paths)

            'Sauvegarde des paramètres du document
            My.Component.Init.SaveParamDocument(Me.userParameters)

            'Fonction généric classe dans le composant Commun
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths)

        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim WAE As Exceptions.WindowsApplicationException
            WAE = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x6804_Init_Error

            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw WAE

        Finally
            ' Clears the locals whether the copy and open succeeded or threw. No other state is
            ' released here.
            folders = Nothing
            files = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' ActiveDocument is read only when at least one document is open, which avoids accessing it
    ''' with no document open.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'Force the DocumentBeforeClosing Event call of the Word VTO
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then My.Component.ApplicationManager.Application.ActiveDocument.Save()


        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim WAE As Exceptions.WindowsApplicationException
            WAE = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            WAE.ErrorNumber = enuExceptionNumber.AU3x6804_InitComplete_Error

            Trace.TraceError("Error : " & WAE.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw WAE

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Runs the common checks first. It then activates Word and checks the document, the active
    ''' state, the view, the bookmark "e01" and the section count, and finally runs the three local
    ''' header checks. The first state that is not Ok is returned, so later checks run only when
    ''' earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim rdsState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The False argument is passed the same way in TestComplete's CommonTasks call.
            rdsState = My.Component.PreTest.CommonTasks(Me.Resources, False)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Activate the process applcation
            My.Component.ApplicationManager.Activate()

            'Get le document 
            rdsState = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            ' Uses the document field set in Init, so this check depends on Init having opened the
            ' working copy.
            rdsState = My.Component.PreTest.IsDocumentActive(Me.Resources, Me.document)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier si la vue entière est bien activée
            rdsState = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier la présence du signet
            rdsState = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, "e01")
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier que les sections ne sont pas continues
            rdsState = My.Component.PreTest.CountSectionOk(Me.Resources, Me.document, 2)
            ' Runs before the three local checks below, all of which index Sections.Item(2).
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier si le header n'a pas de contenu
            rdsState = ContentHeaderOK(Me.Resources, Me.document)
            ' Order matters: content is checked before text, and text before alignment. A header
            ' holding a field therefore gets the ContentHeaderOK warning even when its text or
            ' alignment is also wrong.
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier si le texte header1 à été modifié
            rdsState = TextChangeHeaderOK(Me.Resources, Me.document)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

            'Vérifier si l'alignement à été modifié
            rdsState = TextAlignOK(Me.Resources, Me.document)
            If rdsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdsState
            End If

        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_PreTest_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Only reached after every check returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Always returns an Ok ReadyState when grading completes; the verdict is carried by
    ''' result.Score (0 or 100) and result.Message. Footer content is checked first, then the
    ''' first-page option (A), the odd/even option (B), and finally linking of the section 2
    ''' even-page header (C).
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim listeFooter As List(Of Microsoft.Office.Interop.Word.HeaderFooter) = Nothing
        ' Holds the user's ShowFieldCodes setting, so the view can be put back after the field
        ' code is read.
        Dim ffichComplet As Boolean
        ' Set to True only when footer1 has exactly one field and its text does not match the
        ' expected pattern. It stays False when footer1 has no field; the later Fields.Count = 0
        ' test handles that case.
        Dim champIncorrect As Boolean
        Dim YenuaUnChamp As Microsoft.Office.Interop.Word.Range
        Dim contenuDuChamp As String = String.Empty
        Dim footer1 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        Dim footer4 As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        YenuaUnChamp = Nothing
        champIncorrect = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' A new Result is assigned before any check, so the ByRef caller always receives a fresh
        ' object even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        'Récupérer les (2 ou 4) HeaderFooters
        listeFooter = Me.RecupFooter(Me.document)
        ' These reads happen before the Try block, so an exception here is not wrapped by this
        ' method's handlers. Footer4 is the section 2 even-page footer, read even when odd and
        ' even pages do not differ.
        footer1 = document.Sections.Item(1).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)
        footer4 = document.Sections.Item(2).Footers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages)

        Try

            ' Any footer with two or more fields, any content control or any shape gives score 0
            ' with message D. Exactly one field is allowed, unlike ContentHeaderOK, which rejects
            ' even one field in a header.
            For Each msoFoot As Microsoft.Office.Interop.Word.HeaderFooter In listeFooter
                If msoFoot.Range.Fields.Count > 1 Or msoFoot.Range.ContentControls.Count > 0 Or msoFoot.Shapes.Count > 0 Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next msoFoot

            'HeaderFooter 1
            'Le header footer ne contient qu'un seul champ
            If footer1.Range.Fields.Count = 1 Then
                'Afficher le champ
                ffichComplet = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes
                ' ShowFieldCodes is switched on around the two reads below, so the text and the
                ' field code are captured under that view setting.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

                'le contenu du champ
                contenuDuChamp = footer1.Range.Text
                ' Fields.Item(1) is safe here because the enclosing If guarantees exactly one
                ' field.
                YenuaUnChamp = footer1.Range.Fields.Item(1).Code

                ' The saved setting is put back before comparing. The expected text is the
                ' Var_TextFooter resource, then character 32, character 19, the field code text,
                ' character 21 and character 13, all compared in lower case. With resource "T" and
                ' code "C", the footer must read "t", then character 32, character 19, "c",
                ' character 21 and character 13.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = ffichComplet

                'Pas {PAGE}
                If contenuDuChamp.ToLower <> Me.Resources.GetStringValue("Var_TextFooter").ToLower & Convert.ToChar(32) & Convert.ToChar(19) & YenuaUnChamp.Text.ToLower & Convert.ToChar(21) & Convert.ToChar(13) Then
                    champIncorrect = True
                End If

            End If

            'Verifier que le texte de headerfooter est supprimé , paragraphe supprimé, onglet {Page} supprimé
            'pour toutes les sections


            If footer1.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) = String.Empty Or _
         footer1.Range.Paragraphs.Count <> 1 Or footer1.Range.Fields.Count = 0 Or _
        champIncorrect Or _
         footer4.Range.Text.Replace(CARRIAGE_RETURN, String.Empty) <> String.Empty Or _
        footer4.Range.Paragraphs.Count <> 1 Or footer4.Range.Fields.Count > 0 Then 'Ou le champ page

                ' Gives score 0 with message D when footer1 is empty, has more than one paragraph,
                ' has no field or has the wrong field text, or when footer4 has any text, extra
                ' paragraphs or a field. Together with the loop above, footer1 must hold exactly
                ' one field.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier si cocher sur l'onglet "pages différentes"
            If document.PageSetup.DifferentFirstPageHeaderFooter <> 0 Then
                'On a coché différentes pour première page
                result.Score = 0
                ' The first-page option is checked before the odd/even option, so a document with
                ' both settings wrong gets message A.
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' With the option off, the footer loop above saw only the two primary footers, so this
            ' rule is what catches a missing odd/even setup.
            If document.PageSetup.OddAndEvenPagesHeaderFooter = 0 Then

                'On a pas coché different pour les pages paire et impaire
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier si lier au document précedent pour le dernier header
            If document.Sections.Item(2).Headers.Item(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterEvenPages).LinkToPrevious Then
                ' Only the section 2 even-page header's LinkToPrevious is checked. A linked header
                ' here gives message C even when everything else passed.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when none of the rules above returned early.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_Test_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae

        Finally
            ' Runs on every exit path, including the early returns, so the document field is
            ' always Nothing once Test ends.
            Me.document = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Only the full-success path reaches this return, after score 100 has been set.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Each cleanup step runs only if the previous one returned Ok. For example, if CloseOtherFiles
    ''' fails, user parameters are not restored and the folders are not cleaned. Document parameters
    ''' are restored before the working file is closed, and user parameters are restored after the
    ''' other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim rdtsState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Fonction généric classe dans le composant Commun
            rdtsState = My.Component.TestComplete.CommonTasks(Me.Resources, False)

            If rdtsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and source folders. If that close fails, its own state is returned in place of
                ' None.
                If rdtsState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer les fichiers présents dans les répertoires de l'usager
                    Dim rdtsCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
                    If rdtsCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rdtsCloseState
                    End If
                End If
                ' For any other state that is not Ok, including None after a successful close, the
                ' CommonTasks state is returned and the restore steps below are skipped.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdtsState
            End If

            'Restaurer les paramétres du document 
            My.Component.TestComplete.RestoreParamDocument(Me.userParameters)

            'Fermer le document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Fermer tout les autres documents (sauf index et plan)
            rdtsState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' This result can stop the method before RestoreUserParameters runs.
            If rdtsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdtsState
            End If

            'Restaurer les paramétres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermer les fichiers présents dans les répertoires de l'usager
            rdtsState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.SourceFolder(Me.Resources), Me.Resources)
            ' Runs after the user parameters are restored, using the same working and source
            ' folders that PreInit and Init used.
            If rdtsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdtsState
            End If

            'Fonction généric classe dans le composant Commun
            rdtsState = My.Component.TestComplete.FinalTasks(Me.Resources)
            If rdtsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rdtsState
            End If


        Catch exWAE As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As Exceptions.WindowsApplicationException
            wae = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6804_TestComplete_Error

            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete gives the final state only after every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
