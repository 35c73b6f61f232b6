' Runs one assigned unit's lifecycle against a Word document. PreInit validates the host
' application, empties a folder and saves the user's parameters. Init copies the source file into
' the working folder, then opens and activates the copy. InitComplete moves to page 6, and PreTest
' runs a chain of document checks that stops at the first ReadyState other than Ok. TestComplete
' restores the saved parameters and closes the files. State passes between phases through
' savedUserParameters and workingDocument, so PreInit must run before Init and TestComplete, and
' Init before PreTest; under UTPTESTING only a single import is compiled in.
#If Not UTPTESTING Then

Imports System.Windows.Forms

Imports System.Windows.Automation
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

#Else
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word
#End If

Friend Class AU3x6811
    Inherits AssignedUnitModel

#Region " Attributes "

#Region " Own attributes "


   ''' <summary>
   ''' Filled by PreInit from SaveUserParameters, then passed to SaveParamDocument in Init and to
   ''' RestoreParamDocument and RestoreUserParameters in TestComplete; if PreInit returns early or
   ''' fails, those later calls receive Nothing.
   ''' </summary>
   Private savedUserParameters As Tools.UserParameters
   ''' <summary>
   ''' Set only by Init, to the copy it opens from the working folder, and handed to the PreTest
   ''' checks (GetDocument, IsDocumentActive, BookmarkExists, HasCorrectSections, CountPagesOk).
   ''' </summary>
   Private workingDocument As Microsoft.Office.Interop.Word.Document = Nothing

#End Region


#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Each value is written to ErrorNumber of the WindowsApplicationException that wraps an
    ''' unexpected failure in the matching method, so a logged error identifies the phase or check
    ''' that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
		' - PreInit Error -
		AU3x6811_PreInit_Error = 22372416
        AU3x6811_Init_Error = 22372417
        AU3x6811_InitComplete_Error = 22372418
        AU3x6811_PreTest_Error = 22372419
        AU3x6811_Test_Error = 22372420
        AU3x6811_TestComplete_Error = 22372421
		AU3x6811_HasCorrectSections_Error = 22372422
        AU3x6811_NoColumns_Error = 22372423
        AU3x6811_CountPagesOk_Error = 22372542
	End Enum

#End Region

#Region " Constructors "

#End Region

#Region " Properties "

#Region " Override properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

	' # Begin of macro [VPT PROPERTY ON COMPONENT PATHS] # Do not remove this comment
	Protected Shadows Property Paths() As Component.Paths
		Set (ByVal Value As Component.Paths)
			' The setter stores the value in pioPaths; Shadows hides the base Paths member, so
			' code in this class works with the Component.Paths type.
			pioPaths = Value
		End Set
		Get
			' The cast gives back the Component.Paths type, so this class can call members such as
			' WorkingFolder, WorkingFile and SourceFilePath on it.
			Return CType(pioPaths, Component.Paths)
		End Get
	End Property
	' # End of macro [VPT PROPERTY ON COMPONENT PATHS] # Do not remove this comment

    ' # Begin of macro [VPT PROPERTY ON COMPONENT MESSAGE] # Do not remove this comment
    ' # End of macro [VPT PROPERTY ON COMPONENT MESSAGE] # Do not remove this comment

#End Region

#End Region

#Region " Methods "

#Region " Shadows methods "

    ''' <summary>
    ''' Failure of the application check returns its non-Ok ReadyState without emptying the folder
    ''' or saving parameters. Otherwise, once all three steps succeed, the base class PreInit result
    ''' is returned.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try

            ' Check application is good
            Dim resultPreInitApplication As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
			' Returning here skips SaveUserParameters, so savedUserParameters keeps its previous
			' value.
			If (resultPreInitApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return resultPreInitApplication
			End If

			' The same Paths(Resources, False) folder is passed again to
			' CloseAllFilesInJalralorFolders in TestComplete.
			Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))

			My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            savedUserParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch ex As WindowsApplicationException

			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' A WindowsApplicationException from the helpers is rethrown unchanged so its own
            ' ErrorNumber is kept. Only other exceptions are wrapped below.
            Throw

        Catch ex As Exception

            ' The original exception becomes the inner exception, and the wrapper gets
            ' AU3x6811_PreInit_Error before being logged and thrown.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_PreInit_Error

            Trace.TraceError("Error : " + wae.ToString())

			TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae

        Finally

        End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()

	End Function

	''' <summary>
	''' Copies the source file into the working folder and opens the copy. The view is then
	''' prepared, the document parameters saved and final cleanup run, in that order.
	''' </summary>
	Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

		TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
		Dim fInfos As Client.Plugin.Base.Component.FileInfos = Nothing
		Dim fiInfos As Client.Plugin.Base.Component.FolderInfos = Nothing

		Try

			Try

				fiInfos = New Client.Plugin.Base.Component.FolderInfos()
				fiInfos.SourceFolder = Paths.SourceFilePath
				fiInfos.DestinationFolder = Paths.WorkingFolder(Resources)

				' Only a single file pair is copied. The destination key File_DestinationName_1 is
				' read again here and in PreTest to build the working file path, so both lookups
				' resolve to the same copied file.
				fInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

				fiInfos.FileInfosList.Add(fInfos)

				Client.Plugin.Base.Component.FileSystem.FileCopy(fiInfos)

				' The copy is opened, not the source under SourceFilePath, and activated so the
				' view setup that follows applies to this document.
				workingDocument = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
				workingDocument.Activate()

				' On affiche les trois volets principaux
				My.Component.Init.ManageInitialView(Paths)

				' On sauvegarde les paramètres du document
				My.Component.Init.SaveParamDocument(savedUserParameters)

				' On Close tout ce qui pourrait empêcher le bon lancment du run
				My.Component.Init.FinalTasks(Resources, Paths)

			Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
				Throw

			Catch ex As Exception

				Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
				wae.ErrorNumber = enuExceptionNumber.AU3x6811_Init_Error

				Trace.TraceError("Error : " + wae.ToString())

                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
				Throw wae

			End Try

		Finally

			' The Finally runs on success and on the rethrow paths alike, releasing the two local
			' descriptors either way.
			fiInfos = Nothing
			fInfos = Nothing

		End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

		Return MyBase.Init()

	End Function

    ''' <summary>
    ''' Page 6 is used here, and CountPagesOk in PreTest requires exactly 6 pages, so the target
    ''' page exists whenever that check passes.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim commonTools As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            ' Scrolls the view first, then moves the selection with GoTo to the same page, so the
            ' caret and the visible page agree.
            commonTools.PageScroll(6)
            My.Component.ApplicationManager.Application.Selection.GoTo(WdGoToItem.wdGoToPage, , , 6)
        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_InitComplete_Error
            Trace.TraceError("Error : " + wae.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks run in a fixed order, and the first ReadyState other than Ok is returned at once with
    ''' the trace closed. For example, a missing bookmark returns BookmarkExists' result and the
    ''' section and page counts are never read; the base PreTest result is returned only when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

			Dim resultPreTest As AssignedUnit.ReadyState

            ' Common Task PreTest
            resultPreTest = My.Component.PreTest.CommonTasks(Resources, False)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			' Brings the application forward before the document lookups so IsDocumentActive tests
			' the state the user sees.
			My.Component.ApplicationManager.Activate()

			' We get the last opened document
			resultPreTest = My.Component.PreTest.GetDocument(Resources, workingDocument, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			resultPreTest = My.Component.PreTest.IsDocumentActive(Resources, workingDocument)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			' On met en place la grille de relecture et l'affichage en mode page
			resultPreTest = My.Component.PreTest.ViewIncorrect(Resources)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			' If the document misses a bookmark, display a dialogbox and starts again from WorkingFolder step
			Dim arrBookmarks As String() = New String() {"s01", "s02", ResourceManager.Bookmarks.MacNeice.ToString, ResourceManager.Bookmarks.OBrien.ToString, ResourceManager.Bookmarks.Yeats.ToString, Resources.GetBaseStringValue("var_bookmarkInfo_Name")}
			resultPreTest = My.Component.PreTest.BookmarkExists(Resources, workingDocument, arrBookmarks)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			' Requires at least 2 sections. A document with 1 section yields
			' ShowDialogAndStartAgain, while 2 or more pass.
			resultPreTest = HasCorrectSections(Resources, workingDocument, 2)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If

			' Requires exactly 6 pages. Both 5 and 7 pages yield ShowDialogAndStartAgain.
			resultPreTest = CountPagesOk(Resources, workingDocument, 6)
			If (resultPreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
				TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
				Return resultPreTest
			End If


		Catch ex As WindowsApplicationException
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

			Throw
		Catch ex As Exception
			' Only exceptions that are not WindowsApplicationException reach here; they are
			' wrapped with AU3x6811_PreTest_Error.
			Dim wae As WindowsApplicationException = Nothing
			' No wae coming from catched calls. The exception is unexpected. Log it.
			wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
			wae.ErrorNumber = enuExceptionNumber.AU3x6811_PreTest_Error

			Trace.TraceError("Error : " + wae.ToString())
			TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
			Throw wae
		End Try

		TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

		Return MyBase.PreTest()

	End Function

    ''' <summary>
    ''' Cleanup runs in a set order: the common tasks, then restoring document parameters, closing
    ''' the working file and other files, restoring user parameters, closing the files in the
    ''' folders and the final tasks. The first ReadyState other than Ok stops the sequence and is
    ''' returned.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try

            ' On supprime la grille de relecture et si besoin on reaffiche la fenêtre
            Dim resultTestComplete As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If (resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' When CommonTasks returns None, files in the working folder and in the
                ' Paths(Resources, False) folder are closed before returning. If that close fails,
                ' its result replaces the None result; otherwise None is returned.
                If (resultTestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If (result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return result
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return resultTestComplete
            End If

            ' On restaure les parametres du document
            My.Component.TestComplete.RestoreParamDocument(savedUserParameters)

            ' The result of CloseWorkingFile is not checked, so the sequence goes on to
            ' CloseOtherFiles whatever it does.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            resultTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return resultTestComplete
            End If

            ' The user parameters are restored only after the working file and other files are
            ' closed, and before the folders are cleared.
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' The same two folders as the None branch above; on the Ok path this runs after the
            ' parameters are restored.
            resultTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            If (resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return resultTestComplete
            End If

            resultTestComplete = My.Component.TestComplete.FinalTasks(Resources)
            If (resultTestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return resultTestComplete
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_TestComplete_Error
            Trace.TraceError("Error : " + wae.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Custom methods "

#Region " Check document "

    ''' <summary>
    ''' Compares Sections.Count with iCountSection using less-than, so extra sections pass. With
    ''' iCountSection = 2, a document with 3 sections returns Ok, while 1 section returns
    ''' ShowDialogAndStartAgain with a warning dialog.
    ''' </summary>
    Private Function HasCorrectSections(ByVal unitResources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal targetDocument As Microsoft.Office.Interop.Word.Document, ByVal iCountSection As Int32) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' This instance is replaced before use on the failing branch and is not used on the Ok
        ' branch.
        Dim messageContent As New V1.Forms.MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "HasCorrectSections")

        Try

            ' On verifie que le nombre de sections dans le document correspond au nombre de section dans le modèle
            If targetDocument.Sections.Count < iCountSection Then
                messageContent = New V1.Forms.MessageBoxContent()
                ' The message and title come from resources, so the dialog text is set by resource
                ' keys and not here.
                messageContent.Message = unitResources.GetStringValue("General_Message_D")
                messageContent.Title = unitResources.GetStringValue("MessageBox_Title_Warning")
                messageContent.Buttons = MessageBoxButtons.OK
                messageContent.Icon = MessageBoxIcon.Exclamation
                Trace.TraceInformation("Retour Nombre de section: ShowDialogAndStartAgain")

                TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectSections", "ShowDialogAndStartAgain")

                ' ShowDialogAndStartAgain carries the message content back to PreTest, which
                ' returns it unchanged to its caller.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            End If

            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectSections", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectSections")
            Throw

        Catch ex As Exception
            ' Errors thrown by the Word interop call, for example while reading Sections, are
            ' wrapped here with AU3x6811_HasCorrectSections_Error.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectSections du point : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_HasCorrectSections_Error
            Trace.TraceError("Error : " + wae.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "HasCorrectSections")
            Throw wae

        End Try

    End Function

#End Region

    Private Function NoColumns(ByVal wordRange As Microsoft.Office.Interop.Word.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "NoColumns")

        Try

            If wordRange.PageSetup.TextColumns.Count = 1 Then
                Trace.TraceInformation("Retour : True")

                TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns", "Retour : True")

                Return True
            ElseIf wordRange.Text.Substring(0, 1) <> Convert.ToChar(12) Then
                Trace.TraceInformation("Retour : True")

                TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns", "Retour : True")

                Return True
            ElseIf wordRange.Sections.Count <> 2 Then
                Trace.TraceInformation("Retour : True")

                TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns", "Retour : True")

                Return True
            Else
                Trace.TraceInformation("Retour : False")

                TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns", "Retour : False")

                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction NoColumns du point : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_NoColumns_Error
            Trace.TraceError("Error : " + wae.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "NoColumns")
            Throw wae

        End Try

    End Function

    ''' <summary>
    ''' Reads the page count from the document's Range.Information, which returns an Object and is
    ''' converted with CType to Int32. Any count other than countPage fails, so with countPage = 6
    ''' both 5 and 7 give ShowDialogAndStartAgain.
    ''' </summary>
    Private Function CountPagesOk(
        ByVal unitResources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager,
        ByVal targetDocument As Microsoft.Office.Interop.Word.Document,
        ByVal countPage As Integer) As AssignedUnit.ReadyState

        Dim messageContent As New V1.Forms.MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "CountPagesOk")

        Try
            'On verifie que le nombre de pages dans le document correspond au nombre attendu

            If CType(targetDocument.Range.Information(WdInformation.wdNumberOfPagesInDocument), Int32) <> countPage Then

                messageContent = New V1.Forms.MessageBoxContent()
                ' Uses the same General_Message_D text and warning title as HasCorrectSections, so
                ' both failures show the user the same dialog.
                messageContent.Message = unitResources.GetStringValue("General_Message_D")
                messageContent.Title = unitResources.GetStringValue("MessageBox_Title_Warning")
                messageContent.Buttons = MessageBoxButtons.OK
                messageContent.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType.ToString(), "CountPagesOk", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageContent)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPagesOk", "Ok")

            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch exWae As WindowsApplicationException

            ' The exception variable is not used; Throw without an argument rethrows the original
            ' exception unchanged.
            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPagesOk")

            Throw
        Catch ex As Exception

            ' Other failures, such as a failing Word call or a count that cannot be converted, are
            ' wrapped with AU3x6811_CountPagesOk_Error.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de CountPagesOk de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x6811_CountPagesOk_Error
            Trace.TraceError("Error : " + wae.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "CountPagesOk")

            Throw wae
        End Try
    End Function

#End Region

#End Region

End Class
