Namespace My.Resources

    ''' <summary>
    ''' Suite de CommonResources (My/Resources/CommonResources.Designer.vb de la partie 011) : le
    ''' libellé de la feuille d'historique des classeurs partagés.
    ''' </summary>
    Partial Friend Class CommonResources

        Friend Shared ReadOnly Property WORKBOOK_SHEET_HISTORY_NAME() As String
            Get
                Return ResourceManager.GetString("WORKBOOK_SHEET_HISTORY_NAME", resourceCulture)
            End Get
        End Property

    End Class

End Namespace
