Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class CommonResources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TelbeFen.Mediaplus.Components.Office.V2013.Excel.CommonResources", GetType(CommonResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Class.
        '''</summary>
        Friend Shared ReadOnly Property API_FORMULA_BDD_CLASS() As String
            Get
                Return ResourceManager.GetString("API_FORMULA_BDD_CLASS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à FALSE.
        '''</summary>
        Friend Shared ReadOnly Property BOOLEAN_FALSE() As String
            Get
                Return ResourceManager.GetString("BOOLEAN_FALSE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Evaluation de formule.
        '''</summary>
        Friend Shared ReadOnly Property DIALOG_EVALUATE_TITLE() As String
            Get
                Return ResourceManager.GetString("DIALOG_EVALUATE_TITLE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à #REF.
        '''</summary>
        Friend Shared ReadOnly Property ERROR_REF() As String
            Get
                Return ResourceManager.GetString("ERROR_REF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à F1.
        '''</summary>
        Friend Shared ReadOnly Property EXCEL_HELP() As String
            Get
                Return ResourceManager.GetString("EXCEL_HELP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à ABS.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_ABS() As String
            Get
                Return ResourceManager.GetString("FUNCTION_ABS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à ET.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_AND() As String
            Get
                Return ResourceManager.GetString("FUNCTION_AND", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à TABLEAU.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_ARRAY() As String
            Get
                Return ResourceManager.GetString("FUNCTION_ARRAY", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à MOYENNE.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_AVERAGE() As String
            Get
                Return ResourceManager.GetString("FUNCTION_AVERAGE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à NB.SI.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_COUNTIF() As String
            Get
                Return ResourceManager.GetString("FUNCTION_COUNTIF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à BDNB.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_DCOUNT() As String
            Get
                Return ResourceManager.GetString("FUNCTION_DCOUNT", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SI.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_IF() As String
            Get
                Return ResourceManager.GetString("FUNCTION_IF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à MIN.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_MIN() As String
            Get
                Return ResourceManager.GetString("FUNCTION_MIN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à MAINTENANT.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_NOW() As String
            Get
                Return ResourceManager.GetString("FUNCTION_NOW", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à OU.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_OR() As String
            Get
                Return ResourceManager.GetString("FUNCTION_OR", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à VPM.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_PMT() As String
            Get
                Return ResourceManager.GetString("FUNCTION_PMT", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SOUS.TOTAL.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_SUBTOTAL() As String
            Get
                Return ResourceManager.GetString("FUNCTION_SUBTOTAL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SOMME.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_SUM() As String
            Get
                Return ResourceManager.GetString("FUNCTION_SUM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SOMME.SI.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_SUMIF() As String
            Get
                Return ResourceManager.GetString("FUNCTION_SUMIF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à AUJOURDHUI.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_TODAY() As String
            Get
                Return ResourceManager.GetString("FUNCTION_TODAY", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à RECHERCHEV.
        '''</summary>
        Friend Shared ReadOnly Property FUNCTION_VLOOKUP() As String
            Get
                Return ResourceManager.GetString("FUNCTION_VLOOKUP", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à mpstatusbar.
        '''</summary>
        Friend Shared ReadOnly Property OFFICE_STATUSBAR_NAME() As String
            Get
                Return ResourceManager.GetString("OFFICE_STATUSBAR_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Documents (du Package (m'.
        '''</summary>
        Friend Shared ReadOnly Property OFFICE_TEMPLATES_FOLDER() As String
            Get
                Return ResourceManager.GetString("OFFICE_TEMPLATES_FOLDER", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à mpribbonthemeoffice.
        '''</summary>
        Friend Shared ReadOnly Property OFFICE_THEME_NAME() As String
            Get
                Return ResourceManager.GetString("OFFICE_THEME_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à mpstoprecording.
        '''</summary>
        Friend Shared ReadOnly Property OFFICE_TOOL_STOPRECORD_NAME() As String
            Get
                Return ResourceManager.GetString("OFFICE_TOOL_STOPRECORD_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à VBModule.
        '''</summary>
        Friend Shared ReadOnly Property OFFICE_VBMODULE_NAME() As String
            Get
                Return ResourceManager.GetString("OFFICE_VBMODULE_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Impossible d&apos;annuler.
        '''</summary>
        Friend Shared ReadOnly Property QAT_CANT_UNDO() As String
            Get
                Return ResourceManager.GetString("QAT_CANT_UNDO", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dernière action.
        '''</summary>
        Friend Shared ReadOnly Property QAT_LAST_ACTION() As String
            Get
                Return ResourceManager.GetString("QAT_LAST_ACTION", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à QAT.
        '''</summary>
        Friend Shared ReadOnly Property QAT_NAME() As String
            Get
                Return ResourceManager.GetString("QAT_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Annuler.
        '''</summary>
        Friend Shared ReadOnly Property QAT_UNDO() As String
            Get
                Return ResourceManager.GetString("QAT_UNDO", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à STA.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_CELL_CUSTOM_FORMAT_STA() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_CELL_CUSTOM_FORMAT_STA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à GENERAL.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_CELL_NUMBER_FORMAT_GENERAL() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_CELL_NUMBER_FORMAT_GENERAL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à STANDARD.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_CELL_NUMBER_FORMAT_STANDARD() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_CELL_NUMBER_FORMAT_STANDARD", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Critères.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_CRITERIA() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_CRITERIA", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Nouveau_Classeur.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_NEW_WORKBOOK_NAME() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_NEW_WORKBOOK_NAME", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à SourceTCD.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_PIVOT_TABLE_SOURCE() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_PIVOT_TABLE_SOURCE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à Segment.
        '''</summary>
        Friend Shared ReadOnly Property WORKBOOK_SLICER() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_SLICER", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
