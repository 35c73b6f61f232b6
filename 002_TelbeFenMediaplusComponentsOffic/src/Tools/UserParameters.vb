' Stores a set of values about the user's Outlook session for later use: the active folder and
' view, the window state, the reading pane, search, the calendar view, several recent-item lists
' and a few flags. Each Friend property only reads or writes its own private field, with no
' validation, conversion or side effect. This class never talks to Outlook: callers fill the
' fields and later read them back in whatever order they need.
Imports System

Imports Microsoft.Office.Interop

Namespace Tools
''' <summary>
''' Declared Friend, so only code in the same assembly can create it or reach its properties.
''' </summary>
Friend Class UserParameters

    'Données persistantes en vue de leur restitution
    'Outlook : divers
    Private pienuCurrentDefaultFolderType As Microsoft.Office.Interop.Outlook.OlDefaultFolders
    ''' <summary>
    ''' The string fields start as empty strings rather than Nothing, so reading them before they
    ''' are set gives "".
    ''' </summary>
    Private pisActiveFolderEntryId As String = ""
    Private pisActiveFolderStoreId As String = ""
    Private piiCountExplorers As Integer = 0
    Private pisCurrentViewName As String = ""
    Private pibReadingPane As Boolean
    Private pieexplorerWindowState As Microsoft.Office.Interop.Outlook.OlWindowState
    ''' <summary>
    ''' Starts at -1, whereas countExplorers and currentViewCalendarMode start at 0. confirmAddress
    ''' and confirmName also start at -1.
    ''' </summary>
    Private piidaysArchive As Integer = -1
    Private pibQuickSearch As Boolean = False
    ''' <summary>
    ''' Typed Object and starting as Nothing, so any value, a boxed date for instance, can be stored
    ''' without conversion. Readers must cast it themselves.
    ''' </summary>
    Private piocurrentViewCalendarDate As Object = Nothing
    Private piicurrentViewCalendarMode As Integer
    ''' <summary>
    ''' The Array fields start as Nothing. Their properties store and return the reference itself,
    ''' so changing an element through a returned array changes the stored one.
    ''' </summary>
    Private pisnamespaces As Array = Nothing
    Private pianewMail As Array = Nothing
    Private piafileOpen As Array = Nothing
    Private piamoveFolder As Array = Nothing
    Private piainsert As Array = Nothing
    Private piasearch As Array = Nothing
    Private piacontact As Array = Nothing
    Private piabusinessCard As Array = Nothing
    Private piiconfirmAddress As Integer = -1
    Private piiConfirmName As Integer = -1
    'Pour désactiver certains éléments dans le contextmenu d'un message  positionné sur la barre d'état 
    Private pibApptReminder As Boolean
    ''' <summary>
    ''' Like the Array fields, this array is stored and returned by reference, not copied.
    ''' </summary>
    Private piskeepOfflineValue As Byte() = Nothing

    Sub New()
        MyBase.New()
    End Sub

    Friend Property keepOfflineValue() As Byte()
        Get
            Return piskeepOfflineValue
        End Get
        Set(ByVal Value As Byte())
            piskeepOfflineValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Property activeEntryId
    ''' EntryId de la FOLDER active
    ''' </summary>
    ''' <value>Nouvelle EntryId .</value>
    ''' <returns>EntryId .</returns>
    ''' <remarks></remarks>
    Friend Property activeFolderEntryId() As String
        Get
            Return pisActiveFolderEntryId
        End Get
        Set(ByVal Value As String)
            pisActiveFolderEntryId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores any integer given, including zero or a negative value other than -1, with no range
    ''' check.
    ''' </summary>
    Friend Property daysArchive() As Integer
        Get
            Return piidaysArchive
        End Get
        Set(ByVal Value As Integer)
            piidaysArchive = Value
        End Set
    End Property

    ''' <summary>
    ''' Property activeFolderStoreId
    ''' StoreId de la FOLDER active
    ''' </summary>
    ''' <value>Nouvelle StoreId .</value>
    ''' <returns>StoreId .</returns>
    ''' <remarks></remarks>
    Friend Property activeFolderStoreId() As String
        Get
            Return pisActiveFolderStoreId
        End Get
        Set(ByVal Value As String)
            pisActiveFolderStoreId = Value
        End Set
    End Property

    ''' <summary>
    ''' Property currentViewName
    ''' Nom de la View active
    ''' </summary>
    ''' <value>Nom de la View active .</value>
    ''' <returns>Nom de la View active.</returns>
    ''' <remarks></remarks>
    Friend Property currentViewName() As String
        Get
            Return pisCurrentViewName
        End Get
        Set(ByVal Value As String)
            pisCurrentViewName = Value
        End Set
    End Property

    Friend Property currentDefaultFolderType() As Microsoft.Office.Interop.Outlook.OlDefaultFolders
        Get
            Return pienuCurrentDefaultFolderType
        End Get
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.OlDefaultFolders)
            pienuCurrentDefaultFolderType = Value
        End Set
    End Property

    ''' <summary>
    ''' A plain counter with no range check. The class never updates it by itself, so it holds only
    ''' what the last caller wrote.
    ''' </summary>
    Friend Property countExplorers() As Integer
        Get
            Return piiCountExplorers
        End Get
        Set(ByVal Value As Integer)
            piiCountExplorers = Value
        End Set
    End Property

    Friend Property readingPane() As Boolean
        Get
            Return pibReadingPane
        End Get
        Set(ByVal Value As Boolean)
            pibReadingPane = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any OlWindowState value and does not check it.
    ''' </summary>
    Friend Property explorerWindowState() As Microsoft.Office.Interop.Outlook.OlWindowState
        Get
            Return pieexplorerWindowState
        End Get
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.OlWindowState)
            pieexplorerWindowState = Value
        End Set
    End Property

    Friend Property quickSearch() As Boolean
        Get
            Return pibQuickSearch
        End Get
        Set(ByVal Value As Boolean)
            pibQuickSearch = Value
        End Set
    End Property

    Friend Property currentViewCalendarDate() As Object
        Get
            Return piocurrentViewCalendarDate
        End Get
        Set(ByVal Value As Object)
            piocurrentViewCalendarDate = Value
        End Set
    End Property

    Friend Property currentViewCalendarMode() As Integer
        Get
            Return piicurrentViewCalendarMode
        End Get
        Set(ByVal Value As Integer)
            piicurrentViewCalendarMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts an Array of any element type and rank, and returns it exactly as given.
    ''' </summary>
    Friend Property namespaces() As Array
        Get
            Return pisnamespaces
        End Get

        Set(ByVal Value As Array)
            pisnamespaces = Value
        End Set

    End Property

    ''' <summary>
    ''' This property and the six after it behave alike: set replaces the stored reference, and get
    ''' returns it, which is Nothing until set.
    ''' </summary>
    Friend Property newMailMRU() As Array
        Get
            Return pianewMail
        End Get

        Set(ByVal Value As Array)
            pianewMail = Value
        End Set
    End Property

    Friend Property fileOpenMRU() As Array
        Get
            Return piafileOpen
        End Get

        Set(ByVal Value As Array)
            piafileOpen = Value
        End Set
    End Property

    Friend Property moveFolderMRU() As Array
        Get
            Return piamoveFolder
        End Get

        Set(ByVal Value As Array)
            piamoveFolder = Value
        End Set
    End Property

    Friend Property insertMRU() As Array
        Get
            Return piainsert
        End Get

        Set(ByVal Value As Array)
            piainsert = Value
        End Set
    End Property

    Friend Property searchMRU() As Array
        Get
            Return piasearch
        End Get

        Set(ByVal Value As Array)
            piasearch = Value
        End Set
    End Property

    Friend Property contactMRU() As Array
        Get
            Return piacontact
        End Get

        Set(ByVal Value As Array)
            piacontact = Value
        End Set
    End Property


    Friend Property businessCardMRU() As Array
        Get
            Return piabusinessCard
        End Get

        Set(ByVal Value As Array)
            piabusinessCard = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns -1 until a caller sets it. confirmName behaves the same way.
    ''' </summary>
    Friend Property confirmAddress() As Integer
        Get
            Return piiconfirmAddress
        End Get

        Set(ByVal Value As Integer)
            piiconfirmAddress = Value
        End Set
    End Property


    Friend Property confirmName() As Integer
        Get
            Return piiConfirmName
        End Get
        Set(ByVal Value As Integer)
            piiConfirmName = Value
        End Set
    End Property

    '''pour permttre de désactiver l'accès au rappel s'il n'y a pas de Rappel
    Friend Property apptReminder() As Boolean
        Get
            ' Defaults to False because the field has no initializer.
            Return pibApptReminder
        End Get
        Set(ByVal Value As Boolean)
            pibApptReminder = Value
        End Set
    End Property

End Class
End Namespace
