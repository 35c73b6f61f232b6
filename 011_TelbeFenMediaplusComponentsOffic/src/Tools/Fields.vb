Namespace Tools
    ''' <summary>
    ''' Valeurs partagées par les AU : notes données au Result et nature des objets comptés par le PreTest.
    ''' </summary>
    Public NotInheritable Class Fields
        ''' <summary>Note de l'exercice : échec ou réussite.</summary>
        Public Enum JalralorScore
            FAILED = 0
            OK = 100
        End Enum

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Objets que PreTest.ObjectDeletedOrAdded compte sur la diapositive : la valeur est le nombre
    ''' attendu (une forme).
    ''' </summary>
    Public Enum enuTypeObject
        Forme = 1
    End Enum
End Namespace
