' Stores a set of Outlook-related values for the current user: folder IDs, the view and window
' state, calendar date and mode, counters, flags and several arrays. Each property is a plain
' read/write pair over one private field, with no validation, conversion, events or coupling
' between properties. Values come back exactly as the last caller set them, or as the field
' defaults below if never set. The class is Friend, so only this assembly can create or read it,
' and each instance keeps its own copy of the state.
Namespace Tools
''' <summary>
''' Classe encapsulant les parametres utilisateur
''' </summary>
''' <remarks></remarks>
Friend Class UserParameters

    ''' <summary>
    ''' Both ID strings start as "" rather than Nothing, so reads before any assignment give an
    ''' empty string unless a caller later stores Nothing through the setter.
    ''' </summary>
    Private pisActiveFolderEntryId As String = ""
    Private pisActiveFolderStoreId As String = ""
    Private piiCountExplorers As Integer = 0
    Private pisCurrentViewName As String = ""
    ''' <summary>
    ''' This field has no initializer, so it holds the enum's zero value until assigned, and so does
    ''' the window state two lines below.
    ''' </summary>
    Private pienuCurrentDefaultFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders
    Private pibReadingPane As Boolean
    Private pieexplorerWindowState As Microsoft.Office.Interop.Outlook.OlWindowState
    ''' <summary>
    ''' Starts at -1 rather than 0, and the setter accepts any integer, so readers must handle -1
    ''' when the value was never assigned.
    ''' </summary>
    Private piidaysArchive As Integer = -1
    Private pibQuickSearch As Boolean = False
    ''' <summary>
    ''' Declared as Object, so it starts as Nothing and takes any value, with a value type boxed;
    ''' readers must check for Nothing and cast before use.
    ''' </summary>
    Private piocurrentViewCalendarDate As Object = Nothing
    ''' <summary>
    ''' Defaults to 0 until assigned, the same as an integer mode stored as 0.
    ''' </summary>
    Private piicurrentViewCalendarMode As Integer
    'Parametres d'affichage
    Private pisnamespaces As Array = Nothing
    'Actions rapides
    Private pianewMail As Array = Nothing
    Private piafileOpen As Array = Nothing
    Private piamoveFolder As Array = Nothing
    'Onglet Accueil
    Private piainsert As Array = Nothing
    Private piasearch As Array = Nothing
    Private piacontact As Array = Nothing
    'Onglet Afficher
    Private piabusinessCard As Array = Nothing
    ''' <summary>
    ''' Same -1 default as the archive days; no range is enforced.
    ''' </summary>
    Private piiconfirmAddress As Integer = -1

    ''' <summary>
    ''' Defaults to False until a caller sets it.
    ''' </summary>
    Private pibApptReminder As Boolean

    Friend Property activeFolderEntryId() As String
        Get
            Return Me.pisActiveFolderEntryId
        End Get
        Set(ByVal value As String)
            Me.pisActiveFolderEntryId = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores any value as given, so a negative count is kept unchanged.
    ''' </summary>
    Friend Property daysArchive() As Integer
        Get
            Return Me.piidaysArchive
        End Get
        Set(ByVal value As Integer)
            Me.piidaysArchive = value
        End Set
    End Property

    Friend Property activeFolderStoreId() As String
        Get
            Return Me.pisActiveFolderStoreId
        End Get
        Set(ByVal value As String)
            Me.pisActiveFolderStoreId = value
        End Set
    End Property

    Friend Property currentViewName() As String
        Get
            Return Me.pisCurrentViewName
        End Get
        Set(ByVal value As String)
            Me.pisCurrentViewName = value
        End Set
    End Property

    ''' <summary>
    ''' Type de dossier ou se trouve l'utilisateur (boite de reception, elements envoyes...)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property currentDefaultFolderType() As Microsoft.Office.Interop.Outlook.OlDefaultFolders
        Get
            Return Me.pienuCurrentDefaultFolderType
        End Get
        Set(ByVal value As Microsoft.Office.Interop.Outlook.OlDefaultFolders)
            Me.pienuCurrentDefaultFolderType = value
        End Set
    End Property

    ''' <summary>
    ''' The count is not kept in step with any open windows here; it changes only when a caller
    ''' assigns it.
    ''' </summary>
    Friend Property countExplorers() As Integer
        Get
            Return Me.piiCountExplorers
        End Get
        Set(ByVal value As Integer)
            Me.piiCountExplorers = value
        End Set
    End Property

    Friend Property readingPane() As Boolean
        Get
            Return Me.pibReadingPane
        End Get
        Set(ByVal value As Boolean)
            Me.pibReadingPane = value
        End Set
    End Property

    Friend Property explorerWindowState() As Microsoft.Office.Interop.Outlook.OlWindowState
        Get
            Return Me.pieexplorerWindowState
        End Get
        Set(ByVal value As Microsoft.Office.Interop.Outlook.OlWindowState)
            Me.pieexplorerWindowState = value
        End Set
    End Property

    Friend Property quickSearch() As Boolean
        Get
            Return Me.pibQuickSearch
        End Get
        Set(ByVal value As Boolean)
            Me.pibQuickSearch = value
        End Set
    End Property

    ''' <summary>
    ''' Date courante pour l'affichage du calendrier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property currentViewCalendarDate() As Object
        Get
            Return Me.piocurrentViewCalendarDate
        End Get
        Set(ByVal value As Object)
            Me.piocurrentViewCalendarDate = value
        End Set
    End Property

    ''' <summary>
    ''' Mode courant pour l'affichage du calendrier (Jour, semaine, mois...)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property currentViewCalendarMode() As Integer
        Get
            Return Me.piicurrentViewCalendarMode
        End Get
        Set(ByVal value As Integer)
            Me.piicurrentViewCalendarMode = value
        End Set
    End Property

    Friend Property namespaces() As Array
        Get
            Return Me.pisnamespaces
        End Get
        Set(ByVal value As Array)
            Me.pisnamespaces = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the stored array reference itself, not a copy, so writing to its
    ''' elements changes what every later reader sees; the same holds for each Array property below.
    ''' </summary>
    Friend Property newMailMRU() As Array
        Get
            Return Me.pianewMail
        End Get
        Set(ByVal value As Array)
            Me.pianewMail = value
        End Set
    End Property

    Friend Property fileOpenMRU() As Array
        Get
            Return Me.piafileOpen
        End Get
        Set(ByVal value As Array)
            Me.piafileOpen = value
        End Set
    End Property

    Friend Property moveFolderMRU() As Array
        Get
            Return Me.piamoveFolder
        End Get
        Set(ByVal value As Array)
            Me.piamoveFolder = value
        End Set
    End Property

    Friend Property insertMRU() As Array
        Get
            Return Me.piainsert
        End Get
        Set(ByVal value As Array)
            Me.piainsert = value
        End Set
    End Property

    Friend Property searchMRU() As Array
        Get
            Return Me.piasearch
        End Get
        Set(ByVal value As Array)
            Me.piasearch = value
        End Set
    End Property

    Friend Property contactMRU() As Array
        Get
            Return Me.piacontact
        End Get
        Set(ByVal value As Array)
            Me.piacontact = value
        End Set
    End Property

    Friend Property businessCardMRU() As Array
        Get
            Return Me.piabusinessCard
        End Get
        Set(ByVal value As Array)
            Me.piabusinessCard = value
        End Set
    End Property

    ''' <summary>
    ''' Holds -1 until assigned; the setter passes any integer through.
    ''' </summary>
    Friend Property confirmAddress() As Integer
        Get
            Return Me.piiconfirmAddress
        End Get
        Set(ByVal value As Integer)
            Me.piiconfirmAddress = value
        End Set
    End Property

    Friend Property apptReminder() As Boolean
        Get
            Return Me.pibApptReminder
        End Get
        Set(ByVal value As Boolean)
            Me.pibApptReminder = value
        End Set
    End Property

End Class
End Namespace
