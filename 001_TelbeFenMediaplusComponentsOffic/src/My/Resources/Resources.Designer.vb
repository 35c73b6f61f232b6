Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TelbeFen.Mediaplus.Components.Office.V2013.Outlook.AssignedUnits.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les affectations de ressource à l'aide de cette classe de ressource fortement typée.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Recherche une chaîne localisée semblable à &lt;?xml version="1.0" encoding="utf-8"?&gt;
        '''&lt;Configuration&gt;
        '''  &lt;Component Functionality="ReleaseQuizz"&gt;1908&lt;/Component&gt;
        '''  &lt;!-- Outlook --&gt;
        '''  &lt;AssignedUnit Functionality="PresentationPin"&gt;1980&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="AssignOutlook2013"&gt;1983&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="AssignOutlook2013Calandar"&gt;2209&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="CreateOutlook2013"&gt;1982&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="ModifyOutlook2013"&gt;3077&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="ModifyOutlook2013Doc"&gt;3080&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="EmailOutlook2013"&gt;2577&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="SearchOutlook2013"&gt;3078&lt;/AssignedUnit&gt;
        '''  &lt;AssignedUnit Functionality="Organize [le reste de la chaîne a été tronqué]&quot;; .
        '''</summary>
        Friend ReadOnly Property XmlConfigFileName() As String
            Get
                Return ResourceManager.GetString("XmlConfigFileName", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
