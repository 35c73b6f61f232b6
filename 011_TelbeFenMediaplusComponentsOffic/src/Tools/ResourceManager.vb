Namespace Tools

  ''' <summary>
  ''' Holds only shared members. Each getter reads one semicolon-separated resource string and
  ''' returns the entry at a language position. The class also keeps one shared process identifier.
  ''' </summary>
  Public NotInheritable Class ResourceManager

    ''' <summary>
    ''' Récupère l'identifiant API de la boite de commande permettant d'éditer une formule Excel
    ''' </summary>
    ''' <returns>L'identifiant API</returns>
    Public Shared Function GetFormulaBddClass() As String

      ' This value is returned whole, without going through GetLocalResource. It is therefore the
      ' same for every language, and any semicolon in it stays part of the result.
      Return My.Resources.CommonResources.API_FORMULA_BDD_CLASS

    End Function

#Region " Autres " 

    ''' <summary>
    ''' The getters in this region add no checks of their own. An out-of-range posLangue surfaces as
    ''' the exception thrown by GetLocalResource.
    ''' </summary>
    Public Shared Function GetExcelHelp(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.EXCEL_HELP, posLangue)
    End Function

    Public Shared Function GetOfficeTemplatesFolder(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.OFFICE_TEMPLATES_FOLDER, posLangue)
    End Function

    Public Shared Function GetVBModuleName(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.OFFICE_VBMODULE_NAME, posLangue)
    End Function

    Public Shared Function GetStatusBarName(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.OFFICE_STATUSBAR_NAME, posLangue)
    End Function

    Public Shared Function GetToolStopRecordName(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.OFFICE_TOOL_STOPRECORD_NAME, posLangue)
    End Function
    Public Shared Function GetOfficeThemeName(ByVal posLangue As Integer) As String
      Return GetLocalResource(My.Resources.CommonResources.OFFICE_THEME_NAME, posLangue)
    End Function

#End Region

#Region " Libellés des dialogues "

    ''' <summary>
    ''' Récupère le libellé de la boite de commande permettant d'éditer une formule Excel
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetDialogEvaluateTitle(ByVal posLangue As Integer) As String

      ' The same posLangue used for formula names selects the dialog title, so the title and the
      ' function names always come from one language column.
      Return GetLocalResource(My.Resources.CommonResources.DIALOG_EVALUATE_TITLE, posLangue)

    End Function

#End Region

#Region " Expressions "

#Region " Booléen "
    ''' <summary>
    ''' Récupère l'expression localisée 'false'
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetBooleanFalse(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.BOOLEAN_FALSE, posLangue)

    End Function
#End Region

#Region " Fonctions "

    ''' <summary>
    ''' Récupère le nom ('ABS') de la fonction 'ABS' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetAbsFunction(ByVal posLangue As Integer) As String

      ' Each function getter returns only the localized name, with no parenthesis or argument
      ' separator added. Callers get the raw entry for the chosen language position.
      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_ABS, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('ET') de la fonction 'AND' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetAndFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_AND, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('TABLEAU') de la fonction 'ARRAY' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetArrayFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_ARRAY, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('MOYENNE') de la fonction 'AVERAGE' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetAverageFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_AVERAGE, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('NB.SI') de la fonction 'COUNTIF' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetCountifFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_COUNTIF, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('BDNB') de la fonction 'DCOUNT' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetDCountFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_DCOUNT, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('SI') de la fonction 'IF' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetIfFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_IF, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('MIN') de la fonction 'MIN' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetMinFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_MIN, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('MAINTENANT') de la fonction 'NOW' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetNowFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_NOW, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('OU') de la fonction 'OR' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetOrFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_OR, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('VPM') de la fonction 'PMT' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetPmtFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_PMT, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('SOUS.TOTAL') de la fonction 'SUBTOTAL' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetSubtotalFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_SUBTOTAL, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('SOMME') de la fonction 'SUM' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetSumFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_SUM, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('SOMME.SI') de la fonction 'SUMIF' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetSumifFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_SUMIF, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('AUJOURDHUI') de la fonction 'TODAY' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetTodayFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_TODAY, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('RECHERCHEV') de la fonction 'VLOOKUP' localisée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetVLookupFunction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.FUNCTION_VLOOKUP, posLangue)

    End Function

#End Region

#End Region

#Region " Classeurs/feuilles de calculs"

    ''' <summary>
    ''' Récupère la description d'erreur localisée pour un lien brisé dans une cellule
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetRefError(ByVal posLangue As Integer) As String

      ' This returns the localized error text as stored, with no trimming, so any comparison
      ' against cell text depends on the resource entry matching character for character.
      Return GetLocalResource(My.Resources.CommonResources.ERROR_REF, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Personnalisé" du format de cellule standard localisé
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetCellCustomFormatSTA(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_CELL_CUSTOM_FORMAT_STA, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Standard" du format de cellule standard localisé
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetCellNumberFormatGeneral(ByVal posLangue As Integer) As String

      ' This reads a different resource from GetCellNumberFormatStandard, even though both
      ' summaries describe a "Standard" label. The two can differ per language, and editing one
      ' resource leaves the other unchanged.
      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_CELL_NUMBER_FORMAT_GENERAL, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Standard" du format de nombre de cellule Excel
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetCellNumberFormatStandard(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_CELL_NUMBER_FORMAT_STANDARD, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Critère" dans les tableaux de données Excel
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetCriteria(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_CRITERIA, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Classeur1" correspondant au classeur créé par défaut au démarrage d'Excel
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetNewWorkbookName(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_NEW_WORKBOOK_NAME, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le libellé "Source de données" de l'assistant de création d'un tableau croisé dynamique
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetPivotTableSourceRange(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_PIVOT_TABLE_SOURCE, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('Segment') du segment localisé
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetWorkbookSlicer(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.WORKBOOK_SLICER, posLangue)

    End Function

#End Region

#Region "Barre d'outils/Ruban"

#Region "Barre d'accès rapide"

    ''' <summary>
    ''' Récupère le nom du bouton de la barre d'accès rapide associé à la propriété LastAction, lorsqu'aucune annulation ne peut être effectuée
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetQatCantUndo(ByVal posLangue As Integer) As String

      ' GetQatCantUndo, GetQatLastAction, GetQatName and GetQatUndo each read their own resource.
      ' A language added to one of them has to sit at the same position in the others, or the same
      ' posLangue returns labels from different languages.
      Return GetLocalResource(My.Resources.CommonResources.QAT_CANT_UNDO, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le préfixe du bouton de la barre d'accès rapide associé à la propriété LastAction
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetQatLastAction(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.QAT_LAST_ACTION, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('LastAction') de la propriété LastAction du bouton de la barre d'accès rapide
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetQatName(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.QAT_NAME, posLangue)

    End Function

    ''' <summary>
    ''' Récupère le nom ('Undo') du bouton 'Touche 0' de la barre d'accès rapide
    ''' </summary>
    ''' <param name="posLangue">Position de la langue dans la ressource, se référer à la classe <see cref="Communicator" /></param>
    ''' <returns>La chaîne localisée</returns>
    Public Shared Function GetQatUndo(ByVal posLangue As Integer) As String

      Return GetLocalResource(My.Resources.CommonResources.QAT_UNDO, posLangue)

    End Function

#End Region

#End Region

#Region "Toolbar"

    ''' <summary>
    ''' This is a shared field, so one value is held per application domain and every caller sees
    ''' the last value written. It stays 0 until the property is set.
    ''' </summary>
    Private Shared _processid As Integer
    ''' <summary>
    ''' The property only stores and returns the value. Nothing in this class checks the number or
    ''' resets it.
    ''' </summary>
    Public Shared Property processId() As Integer
      Get
        Return _processid
      End Get
      Set(ByVal value As Integer)
        _processid = value
      End Set
    End Property

#End Region

#Region " Implémentation privée "

    ''' <summary>
    ''' Every resource read through this method has to list its languages in the same order, because
    ''' one posLangue value is applied to all of them. A resource with fewer entries than the others
    ''' fails only for the positions it lacks. A semicolon inside a translation shifts every later
    ''' entry in that resource by one position. The whole string is split again on each call, and a
    ''' null resxValue raises NullReferenceException before any split happens.
    ''' </summary>
    Private Shared Function GetLocalResource(ByVal resxValue As String, ByVal posLangue As Integer) As String
      ' Split cuts on every semicolon, and posLangue then picks a zero-based entry, so position 0
      ' is the first one. For a value "Faux;False;Falsch", posLangue 1 returns "False". Position
      ' 3, or any negative position, throws IndexOutOfRangeException. Text around each separator
      ' is kept exactly as written, so "Faux; False" returns " False" with its leading space. Two
      ' adjacent semicolons make an empty entry, which comes back as an empty string rather than
      ' an error.
      Return resxValue.Split(";"c)(posLangue)
    End Function

    ''' <summary>
    ''' This private constructor, together with NotInheritable, prevents instances and derived
    ''' classes, so all access goes through the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

  End Class
End Namespace
