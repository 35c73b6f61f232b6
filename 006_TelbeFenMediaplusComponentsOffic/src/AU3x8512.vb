#Region "Imports"
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
#End Region

Friend Class AU3x8512
  Inherits AssignedUnitModel

#Region "Declarations"

  ''' <summary>
  ''' Enumération des numéros d'erreur gravitant autour de la classe.
  ''' </summary>
  ''' <remarks>Cette énumération associe un code chiffré à une information de description d'une erreur.</remarks>
  Private Enum enuExceptionNumber
    AU3x8512_PreInit_Error = 74521752
    AU3x8512_Init_Error = 74521753
    AU3x8512_InitComplete_Error = 74521754
    AU3x8512_PreTest_Error = 74521755
    AU3x8512_Test_Error = 74521756
    AU3x8512_TestComplete_Error = 74521757
  End Enum

#End Region

#Region "Declarations"

  ''' <summary>
  ''' Déclaration de la variable userParameters permettant de stocker les paramètres utilisateurs de Microsoft Office Word.
  ''' </summary>
  ''' <remarks>Utilisée dans les méthodes de l'AU : Init - TestComplete.</remarks>
  Private userParameters As Tools.UserParameters

  ''' <summary>
  ''' Déclaration de la propriété document.
  ''' </summary>
  ''' <remarks>Utilisée dans les méthodes de l'AU : Init - Test - TestComplete.</remarks>
  Private document As Document = Nothing

  '''<summary>
  '''Déclaration de la variable sables d'initialisation permettant de stocker les valeurs du tableau d'entrées.
  ''' </summary>
  ''' <remarks>Utilisée dans les méthodes de l'AU : InitComplete - PreTest.</remarks>
  Private initialValuesTable As New List(Of String)

#End Region

#Region "Propriétés "

  ''' <summary>
  ''' Réccupère le guid de l'AU
  ''' </summary>
  ''' <value>Identifie de manière unique le composant.</value>
  ''' <returns>Retourne la valeur Guid.Empty des attributs de l'AU.</returns>
  ''' <remarks>Utilisé à la suppression d'un événement donné</remarks>
  Public Overrides ReadOnly Property Guid() As Guid
    Get
      ' Guid.Empty is returned rather than an identifier specific to this unit.
      Return Guid.Empty
    End Get
  End Property

''' <summary>
''' Propriéte Paths permet de retourner un objet de type sealed.
''' </summary>
''' <value>objet de type sealed.</value>
''' <returns>Retourne un objet de type sealed (Classe Fermée pour qu'on ne puisse y accéder)</returns>
''' <remarks>Propriété N'appartenant pas à la librairie vu qu'elle est créée spécifiquement pour les AUs Office.</remarks>
Protected Property Paths() As Component.Paths
  Get
    Return CType(pioPaths, Component.Paths)
  End Get
  Set(ByVal value As Component.Paths)
    pioPaths = value
  End Set
End Property

#End Region

#Region "Specific Methods Override"

  Public Overrides Function PreInit() As ReadyState
    'Point d'entrée au demarage de l'AU.
    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
    Try

      'Lancement des tests de validité de l'application.
      Dim rsReady As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
      ' When the application check fails, its state is returned as is and the base PreInit is
      ' not called.
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return rsReady
      End If

      'Vide le répertoire des fichiers sources avant de commencer les manipulations
      Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.SourceFolder(Resources))

      'Renaomme le processus officeword.exe qui sera affiché dans le gestionnaire de tâches par le processus xxx.exe (xxx : nom du fichier de configuration)
      '  qui executera l'aùdit.
      '  Vérifie que le processus ne soit pas déjà lancé
      '  Modifie le menu fichier/dernier fichier utilisé
      '  Copie les fichiers partagés dans le répertoir jalralor0 (couleurs de JalralorEditor, style Heading1, 2 et 3, paramètre d'italique dans les notes de bas de pages)
      '  Navigue dans la bibliothèque de vignettes et insére le dictionnaire de données jalralor0 ( dicJalralorOO.xml)
      '  Modifie le niveau de sécurité des macros
      '  Modifie le chemin de sauvegarde des fichiers du partager d'objets
      '  Ajoute le répertoire text (template) au chemin de recherche des modèles
      '  Modifie le compte pour le trackage des modifications
      My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, _
                                      Resources, _
                                      Nothing)

      'Sauvegarde les paramètres utilisateurs de Microsoft Office Word dans l'objet userParameters
      userParameters = My.Component.PreInit.SaveUserParameters(Resources)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      ' A WindowsApplicationException already carries its own error number and is rethrown
      ' unchanged. Any other exception is wrapped with this phase's number. Every phase below
      ' follows the same pattern.
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_PreInit_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
      Throw myException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
    Return MyBase.PreInit()
  End Function

  Public Overrides Function Init() As ReadyState

    'Point d'entrée à la création de la classe.
    TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
    Dim pioFiles As Client.Plugin.Base.Component.FileInfos
    Try
      '****************************************************************************************************
      '*                                     Copy des fichiers du répertoire source vers
      '*                                    le répértoire de Travail par defaut.
      '****************************************************************************************************
      'Définition du dossier Source, du dossier Destination et des fichiers à copier.

      Dim pioFolders As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, _
                                                        .DestinationFolder = Paths.WorkingFolder(Resources)}

      ' The destination name read from File_DestinationName_1 is the same name opened below and
      ' checked in PreTest, so the resource keys must stay consistent.
      pioFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
      pioFolders.FileInfosList.Add(pioFiles)

      'Appel à la méthode de Copie.
      Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolders)

      '*************************************  Fin De la copy des fichiers. *************************************


      'Ouvre le document de travail et l'active.
      document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
      ' PreTest checks that this document is the active one before grading can go ahead.
      document.Activate()

      'Déplace le curseur à la fin du document .
      My.Component.Init.ManageInitialView(Paths)

      ' Enregistrement de la valeur du paramétre d'orthographe.
      My.Component.Init.SaveParamDocument(userParameters)

      'Supprimer tous les fichiers des rep jalralor2 et jalralor3, libére les objets et affiche le message statique.
      My.Component.Init.FinalTasks(Resources, Paths)

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_Init_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
      Throw myException
    Finally
      pioFiles = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
    Return MyBase.Init()
  End Function

  Public Overrides Function InitComplete() As ReadyState
    'Point d'entrée à l'instanciation de la classe.
    TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

    Try

      ' This is a snapshot of column 2, rows 2 to 6 of the first table, taken right after Init
      ' opened the fresh copy. PreTest reads the same five cells in the same order, so both loop
      ' bounds must stay in step. Values are appended and the list is never cleared here.
      For i As Integer = 2 To 6
        initialValuesTable.Add(document.Tables(1).Rows(i).Cells(2).Range.Text)
      Next i

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_InitComplete_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
      Throw myException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
    Return MyBase.InitComplete()
  End Function

  Public Overrides Function PreTest() As ReadyState
    'Point d'entrée au démarage du Test de l'AU.
    Dim rsReady As ReadyState
    ' This list is rebuilt on each PreTest call, so it reflects the document as the learner left
    ' it, for comparison with the snapshot taken in InitComplete.
    Dim AuDocumentInitialValues As New List(Of String)
    TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

    Try

      'Lancement des tests de faisabilité.
      rsReady = My.Component.PreTest.CommonTasks(Resources, False)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If
      'Active l'application Microsoft Office Word.
      My.Component.ApplicationManager.Activate()

      'Test si le document existe ou non.
      rsReady = My.Component.PreTest.GetDocument(Resources, _
                                                 document, _
                                                 Paths.WorkingFile(Resources, _
                                                                   Resources.GetStringValue("File_DestinationName_1")), _
                                                 Paths)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If

      'Test si le document est actif ou non.
      rsReady = My.Component.PreTest.IsDocumentActive(Resources, document)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If


      'On met le document Word en page de garde
      rsReady = My.Component.PreTest.ViewIncorrect(Resources)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If


      'Test l'existance des index.
      rsReady = My.Component.PreTest.BookmarkExists(Resources, _
                                                          document, _
                                                          New String() {"e01", _
                                                                        "s01"})
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If

      'Test la structure du tableau cible.
      rsReady = My.Component.PreTest.structureTableOk(Resources, document, 2, 1, 2, 7, 14)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady
      End If

      'Test les valeurs du tableau cible.

      For i As Integer = 2 To 6
        AuDocumentInitialValues.Add(document.Tables(1).Rows(i).Cells(2).Range.Text)
      Next i

      ' The learner's current values are compared with the snapshot. A non-Ready state stops the
      ' pre-test before Test runs.
      rsReady = My.Component.PreTest.valuesTableOk(Resources, initialValuesTable, AuDocumentInitialValues, False)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return rsReady

      End If


    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_PreTest_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
      Throw myException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
    Return MyBase.PreTest()
  End Function

  ''' <summary>
  ''' point d'entrée du test du test
  ''' </summary>
  ''' <param name="result"></param>
  ''' <returns>Retourne le type Readystate qui est une énumération possèdant les valeurs : Ready - Pending - Fatal.</returns>
  ''' <remarks>Utilise la propriété document qui est declarée en Privée.</remarks>
  Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
    ' This holds the learner's ShowCodes setting for the checked field. It stays False until a
    ' single field has been found.
    Dim AfficheDesChampsBooleen As Boolean = False

    TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

    'Déclaration de la variable result qui stockera le ou les score(s) obtenus.
    result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

    ' Whatever the outcome, the Finally block drops the document reference, so the document must
    ' be obtained again before any later use.
    Try

      ' A cell range always ends with the end-of-cell mark, which Word counts as one character.
      ' A count of 1 therefore means the learner left the total cell, row 7 of column 2, empty,
      ' and that case gets its own message.
      If document.Tables(1).Columns(2).Cells(7).Range.Characters.Count = 1 Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_SRF")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Exactly one field is required. Zero fields or several fields both lead to response A
      ' with a score of 0.
      If document.Tables(1).Columns(2).Cells(7).Range.Fields.Count <> 1 Then
        '!<0 fields
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' The learner's display setting for this field is kept here so that every exit below can
      ' put it back after the temporary switches to codes and to results.
      AfficheDesChampsBooleen = document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes
      document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = True
      ' With field codes shown, the cell text starts with the field-begin character Chr(19) and
      ' usually a space, for example Chr(19) & " =SUM(ABOVE) ". Trimming them leaves the code
      ' itself, which must start with "=" to count as a formula field.
      If Not document.Tables(1).Columns(2).Cells(7).Range.Text.TrimStart(Chr(19), Chr(32)).StartsWith("=") Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_A")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
        ' Each early return from here on restores the saved ShowCodes value. The empty-cell and
        ' field-count cases above return before the setting was changed.
        document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = AfficheDesChampsBooleen
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' With codes hidden, Range.Text carries the field result followed by the end-of-cell mark
      ' Chr(13) & Chr(7), which TrimEnd removes. The comparison is an exact string match, so a
      ' result displayed as "66 670" or "66670.00" gets response B.
      document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = False
      If document.Tables(1).Columns(2).Cells(7).Range.Text.TrimEnd(Chr(13), Chr(7)) <> "66670" Then
        result.Score = 0
        result.Message = Resources.GetStringValue("Html_Response_B")
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
        '!1 Field but Bad Value
        document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = AfficheDesChampsBooleen
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
      End If

      ' Full marks are given only when the cell holds one formula field whose displayed result
      ' is exactly 66670.
      result.Score = 100
      result.Message = Resources.HtmlWellDone
      document.Tables(1).Columns(2).Cells(7).Range.Fields(1).ShowCodes = AfficheDesChampsBooleen

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_Test_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
      Throw myException

    Finally
      ''Libère les du document.
      document = Nothing
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
    ' Ready is returned for every graded outcome, including a score of 0. The mark travels in
    ' result, and only an exception signals that the phase itself failed.
    Return New ReadyState(ReadyState.EnuReadyState.Ok)
  End Function

  ''' <summary>
  ''' point d'entrée du Testcomplete
  ''' </summary>
  ''' <returns>Retourne le type Readystate qui est une énumération possèdant les valeurs : Ready - Pending - Fatal.</returns>
  ''' <remarks>Utilise la variable userParameters qui est declarée en Privée.</remarks>
  Public Overrides Function TestComplete() As ReadyState
    'Point d'entrée récurrent de la classe.

    TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

    Try
      'Lancement des tests de faisabilité.
      Dim rsReady As ReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        ' On a fatal state the files in the working and source folders are closed before
        ' leaving. If that cleanup fails, its own state is returned in place of the original
        ' one.
        If rsReady.ReadyState = ReadyState.EnuReadyState.None Then
          Dim rsReadyClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
          If rsReadyClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Return rsReadyClose
          End If
        End If
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return rsReady
      End If

      'Restaure les paramétres de l'orthographe.
      My.Component.TestComplete.RestoreParamDocument(userParameters)

      'Ferme le document de travail.
      My.Component.TestComplete.CloseWorkingFile(Resources, 1)

      'Ferme tous les autres docments Office Word ouverts.
      rsReady = My.Component.TestComplete.CloseOtherFiles(Resources)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return rsReady
      End If

      'Restaurer les paramètres utilisateurs
      My.Component.TestComplete.RestoreUserParameters(userParameters)

      'Supprimer tous les fichiers des rep jalralor2 et jalralor3.
      rsReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources), Resources)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return rsReady
      End If

      ' Libère les objets.
      rsReady = My.Component.TestComplete.FinalTasks(Resources)
      If rsReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return rsReady
      End If

    Catch ex As WindowsApplicationException
      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw
    Catch ex As Exception
      Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
      myException.ErrorNumber = enuExceptionNumber.AU3x8512_TestComplete_Error
      Trace.TraceError("Error : " & myException.ToString())
      TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
      Throw myException
    End Try
    TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
    Return MyBase.TestComplete()
  End Function

#End Region

End Class
