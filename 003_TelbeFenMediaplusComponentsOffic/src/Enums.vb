''' <summary>
''' Feuilles du classeur de travail, par leur numéro (Sheets(n)).
''' </summary>
Friend Enum enuSheetNumber
    FirstSheet = 1
    SecondSheet = 2
    ThridSheet = 3
    FourthSheet = 4
End Enum

''' <summary>Notes rendues par le Test d'une unité.</summary>
Friend Enum enuPoint
    Zero = 0
    Hundred = 100
End Enum
