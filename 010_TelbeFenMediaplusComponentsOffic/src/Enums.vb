''' <summary>
''' Noms des phases écrits dans les traces (TraceHelp.DebutTrace/FinTrace) des unités.
''' </summary>
Friend NotInheritable Class ProcTrace
    Public Const PREINIT As String = "PreInit"
    Public Const INIT As String = "Init"
    Public Const INIT_COMPLETE As String = "InitComplete"
    Public Const PRETEST As String = "PreTest"
    Public Const TEST As String = "Test"
    Public Const TESTCOMPLETE As String = "TestComplete"

    Private Sub New()
    End Sub
End Class

''' <summary>Notes rendues par le Test d'une unité.</summary>
Friend Enum ResultScore
    Fail = 0
    GreatSuccess = 100
End Enum

''' <summary>Feuilles du classeur de travail, par leur numéro.</summary>
Friend Enum enuWorkbook
    Feuil1 = 1
    Feuil2 = 2
End Enum

''' <summary>Nombre de fichiers de travail à fermer (TestComplete.CloseWorkingFile).</summary>
Friend Enum enuTypeWorkingFileClose
    SendToStagiaire = 1
End Enum
