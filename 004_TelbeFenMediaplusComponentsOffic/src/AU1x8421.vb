Imports Jalralor
Imports System
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop

''' <summary>
''' Assigned unit for the report page-footer exercise. Phases run in order: PreInit, Init,
''' InitComplete, PreTest, Test, TestComplete. State saved in early phases is read back in later
''' ones.
''' </summary>
Friend Class AU1x8421
    Inherits AssignedUnitModel

    ''' <summary>
    ''' The same instance is filled by SaveRegistryValues in PreInit and read back by
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete. Replacing it between those
    ''' phases would lose the saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Stays the empty list made here until InitComplete fills it. PreTest passes whatever it
    ''' holds to FieldTableOK.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    ''' <summary>
    ''' Only the first member has an explicit value. The others count up by one, giving 74685552
    ''' to 74685557, so inserting or reordering members shifts every later error number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8421_preinit_error = 74685552 '74685552	PRF-AU-PREINIT-ERROR
        AU1x8421_init_error '74685553	PRF-AU-INIT-ERROR
        AU1x8421_initcomplete_error '74685554	PRF-AU-INITCOMPLETE-ERROR
        AU1x8421_pretest_error '74685555	PRF-AU-PRETEST-ERROR
        AU1x8421_test_error '74685556	PRF-AU-TEST-ERROR
        AU1x8421_testcomplete_error '74685557	PRF-AU-TESTCOMPLETE-ERROR
        'Reserver une plage d'erreurs de 74685552 à 74685557
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Thin wrapper over pioPaths. WorkingFolder and the destination file entry are read from
    ''' it in every phase.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#Region "PREINIT"
    ''' <summary>
    ''' PRE INIT : This method is executed on AU creation 
    ''' </summary>
    ''' <returns>A ReadyState object that specify if the preinit tasks succeded or not. To specify failure, return ReadyState.Nok with an error message or throw an exception.</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'initialisation du AU
            result = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ''Controle de la version d'Access 
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            'on vide les repertoires jalralorMediaplusFolder et JalralorSourcesFolder
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            'on enregistre les paramètres de la base de registre dans la classe
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)

            'on fait traitements communs pour tous les AUs
            My.Component.PreInit.CommonTasks()

            'on enregistre les parametres user dans un fichier xml
            My.Component.PreInit.SaveParamUser(Me.userParameters)

            ''on enregistre les fanetres 
            My.Component.PreInit.FinalTasks(Me.userParameters)

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            ' Application exceptions are rethrown unchanged so their own ErrorNumber is kept.
            ' Only other exceptions are wrapped with this phase's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim wexc As Common.Exceptions.WindowsApplicationException
            wexc = New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase wraps unexpected exceptions with its own number from
            ' enuExceptionNumber, so the number identifies the failing phase.
            wexc.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_preinit_error)
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wexc

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'Specify readyState and failure message if pre initialization tasks failed
        Return MyBase.PreInit()

    End Function
#End Region

#Region "INIT"
    ''' <summary>
    ''' INIT : This method is executed on AU launch
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        '-- ici on utilisera pioPath.Item(Resources.FILE_DESTINATION_NAME_1) 
        '    pour charger le fichier de travail dans la bonne application
        Dim result As AssignedUnit.ReadyState
        Dim myFile As Base.Component.FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            'Initialisation du AU
            result = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If
            'charger le fichier de travail en dupliquant dans le dossier My documents\Mediaplus\ le fichier
            ' Amusons vous avec la syntax de VB .NET
            Dim myFolders As Base.Component.FolderInfos
            ' The copy must finish before OpenCurrentDatabase below, which opens the copied
            ' file by its destination name.
            myFolders = New Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths.WorkingFolder}
            myFile = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolders.FileInfosList.Add(myFile)
            Base.Component.FileSystem.FileCopy(myFolders, False)
            'ouverture du fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"))

            My.Component.Init.FinalTasks()

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wexc As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wexc.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_init_error)
            Trace.TraceError("Error : " & wexc.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wexc

        Finally
            ' Runs whether the copy and open succeed or throw.
            myFile = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        'Specify readyState and failure message if initialization tasks failed
        Return MyBase.Init()

    End Function
#End Region

#Region "INITCOMPLETE"
    ''' <summary>
    ''' INITCOMPLETE : This method is executed just after ui visibility
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim result As AssignedUnit.ReadyState

            'Tasks needed to verify and end InitComplete
            result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
            '-- on ouvre le rapport
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acDesign)
            '-- on fait l'inventaire des champs de la table que l'on stocke dans une collection
            Me.initFieldTable = Me.common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim pex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            pex.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_initcomplete_error)
            Trace.TraceError("Error : " & pex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pex

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        'Specify readyState and failure message if InitComplete tasks failed
        Return MyBase.InitComplete

    End Function
#End Region

#Region "PRETEST"
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim result As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            '-- on force l'active sous windows sur la base placée au premier plan
            My.Component.ApplicationManager.Activate()
            'on vérifie si le fichier est ouvert
            result = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on vérifie que l'objet utilisateur existe
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on vérifie si le rapport est présent
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on vérifie si le rapport est ouvert
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on active l'objet
            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on vérifie si l'objet n'est pas en mode edition
            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '-- on vérifie si l'objet est en mode adequat pour etre manipule
            '-- table en mode design ou feuille de donnees
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            '-- report en mode design
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' -- on vérifie si le rapport utilisateur source est OK
            result = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' The Test phase reads the page footer section directly, so its existence is
            ' confirmed here first.
            result = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acPageFooter)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' -- on vérifie si la table utilisateur source est OK
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Me.initFieldTable)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim pex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            pex.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_pretest_error)
            Trace.TraceError("Error : " & pex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pex

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'Specify readyState and failure message if PreTest tasks failed
        Return MyBase.PreTest

    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Launched when User fills in the "Réponse" Wct textbox and clicks "Test" button
    ''' </summary>
    ''' <returns>The itemState</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim rdyResult As Base.AssignedUnit.ReadyState
        Dim mySection As Microsoft.Office.Interop.Access.Section = Nothing

        ' A fresh Result replaces whatever the caller passed in, so a score from an earlier
        ' attempt never carries over.
        result = New AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            mySection = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(Microsoft.Office.Interop.Access.AcSection.acPageFooter)
            ' The checks run in a fixed order and the first mismatch wins: no control gives
            ' SRF, a non-TextBox gives B, the fragment gives C, any other source gives B.
            ' Every wrong answer still returns Ok, with the score left at its default.
            If common.FindControlName(mySection, My.Component.Resources.AuResources.GetStringValue("Var_ControlName")) <> True Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                If Not TypeOf mySection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")) Is Microsoft.Office.Interop.Access.TextBox Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' Both sides are lower-cased, so the check ignores case. A source
                    ' containing this fragment gets response C before the exact comparison
                    ' below is reached, so such a source never scores 100.
                    If DirectCast(mySection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.IndexOf("=iif(([page]>1") <> -1 Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Else
                        ' Comparison is on the whole lower-cased string, so extra spaces or
                        ' different bracketing count as wrong.
                        If DirectCast(mySection.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ControlSource").ToLower Then
                            result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                        Else
                            'On marque ici les bonnes reponses
                            result.Score = 100
                            result.Message = My.Component.Resources.AuResources.HtmlWellDone
                            ' Leaving the Try this way still runs the Finally block before
                            ' execution reaches the label.
                            GoTo suite
                        End If
                    End If
                End If
            End If

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim pex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            pex.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_test_error)
            Trace.TraceError("Error : " & pex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pex

        Finally
            ' Runs on every exit from the Try, including the early returns and the jump to
            ' suite.
            mySection = Nothing
        End Try
suite:
        ' Mise a jour des informations retour d jalralorMediaplus (WCT)
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        'Example of (successful) way to end Test tasks : don't modifiy this code
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TESTCOMPLETE"
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'On fait les taches communes
            result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' NotApplicable still closes files in the working folder before returning. Any
                ' other non-Ok result returns with no cleanup.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' On restaure les parametres de la base de données
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'On ferme le fichier de travail (s'il est ouvert)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            'On ferme tous les autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'On remet les parametres origine de la base de registre
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            '' On ferme tous les fichiers jalralorMediaplusFolder, jalralorSourceFolder et jalralorSolutionsFolder
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            '' On vide tous les fichiers jalralorMediaplusFolder, jalralorSourceFolder et jalralorSolutionsFolder
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch exBusinessError As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim pex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            pex.ErrorNumber = CInt(enuExceptionNumber.AU1x8421_testcomplete_error)
            Trace.TraceError("Error : " & pex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pex

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'Specify readyState and failure message if TestComplete tasks failed
        Return MyBase.TestComplete

    End Function
#End Region

End Class
