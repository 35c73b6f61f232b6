'''<classAssignedUnit Access="Friend" id="AU1x8501">
''' <summary>
''' Description de la classe.
''' </summary>
''' <remarks>
''' </remarks>
''' </classAssignedUnit>
Partial Friend Class AU1x8501
    


#Region "Variables de la classe"


#End Region

#Region "Constructeur de la classe"

#End Region


#Region "Implémente Paths.Net"
#End Region

End Class
