Imports Microsoft.Office.Interop.Outlook


Namespace Tools

''' <summary>
''' Holds the explorer, view and most-recently-used settings as a plain property bag. Setters store
''' values unchecked. Arrays are kept by reference, so a caller changing an array after assigning it
''' changes the stored state too.
''' </summary>
Friend Class UserParameters

    '###########################################################################################################
    'private variables members
    '###########################################################################################################

    Private pisActiveFolderEntryId As String = ""
    ''' <summary>
    ''' The store id goes with the entry id above. Outlook needs both to find the same folder again.
    ''' </summary>
    Private pisActiveFolderStoreId As String = ""
    Private piiCountExplorers As Integer = 0
    Private pisCurrentViewName As String = ""
    ''' <summary>
    ''' No initializer, so this holds numeric 0 until assigned.
    ''' </summary>
    Private pienuCurrentDefaultFolderType As OlDefaultFolders
    Private pibReadingPane As Common.enuStateReadingPane
    Private pieexplorerWindowState As OlWindowState
    ''' <summary>
    ''' Starts at -1 rather than 0. A reader must treat -1 as never assigned before using it as a
    ''' number of days.
    ''' </summary>
    Private piidaysArchive As Integer = -1
    Private pibQuickSearch As Boolean = False
    ''' <summary>
    ''' Declared as Object so it can stay Nothing when no calendar date was taken. Check for Nothing
    ''' before converting it to a date.
    ''' </summary>
    Private piocurrentViewCalendarDate As Object = Nothing
    ''' <summary>
    ''' No initializer, so this starts at 0, unlike daysArchive and confirmAddress, which start at
    ''' -1.
    ''' </summary>
    Private piicurrentViewCalendarMode As Integer
    ''' <summary>
    ''' These arrays stay Nothing until assigned. Readers must handle Nothing as well as an empty
    ''' array.
    ''' </summary>
    Private pisnamespaces As System.Array = Nothing
    Private pianewMail As System.Array = Nothing
    Private piafileOpen As System.Array = Nothing
    Private piamoveFolder As System.Array = Nothing
    Private piainsert As System.Array = Nothing
    Private piasearch As System.Array = Nothing
    Private piacontact As System.Array = Nothing
    Private piabusinessCard As System.Array = Nothing
    ''' <summary>
    ''' Starts at -1, the same rule as daysArchive: test for -1 before using it as a setting.
    ''' </summary>
    Private piiconfirmAddress As Integer = -1


    '###########################################################################################################
    'public properties members
    '###########################################################################################################
    Friend Property activeFolderEntryId() As String
        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pisActiveFolderEntryId
        End Get

        Set(ByVal Value As String)
            pisActiveFolderEntryId = Value
        End Set
    End Property

    Friend Property daysArchive() As Integer
        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piidaysArchive
        End Get

        Set(ByVal Value As Integer)
            piidaysArchive = Value
        End Set
    End Property

    Friend Property activeFolderStoreId() As String

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pisActiveFolderStoreId
        End Get
        Set(ByVal Value As String)
            pisActiveFolderStoreId = Value

        End Set
    End Property

    Friend Property currentViewName() As String

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pisCurrentViewName
        End Get

        Set(ByVal Value As String)
            pisCurrentViewName = Value
        End Set
    End Property

    Friend Property currentDefaultFolderType() As OlDefaultFolders

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pienuCurrentDefaultFolderType
        End Get

        Set(ByVal Value As OlDefaultFolders)
            pienuCurrentDefaultFolderType = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stored here. Nothing in this class compares it with the live explorer count.
    ''' </summary>
    Friend Property countExplorers() As Integer

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piiCountExplorers
        End Get

        Set(ByVal Value As Integer)
            piiCountExplorers = Value
        End Set
    End Property

    Friend Property readingPane() As Common.enuStateReadingPane

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pibReadingPane
        End Get

        Set(ByVal Value As Common.enuStateReadingPane)
            pibReadingPane = Value
        End Set
    End Property

    Friend Property explorerWindowState() As OlWindowState

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pieexplorerWindowState
        End Get

        Set(ByVal Value As OlWindowState)
            pieexplorerWindowState = Value
        End Set

    End Property


    Friend Property quickSearch() As Boolean

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pibQuickSearch
        End Get

        Set(ByVal Value As Boolean)
            pibQuickSearch = Value
        End Set
    End Property


    ''' <summary>
    ''' The getter returns whatever was stored, Nothing included, without conversion.
    ''' </summary>
    Friend Property currentViewCalendarDate() As Object

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piocurrentViewCalendarDate
        End Get

        Set(ByVal Value As Object)
            piocurrentViewCalendarDate = Value
        End Set
    End Property

    Friend Property currentViewCalendarMode() As Integer

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piicurrentViewCalendarMode
        End Get

        Set(ByVal Value As Integer)
            piicurrentViewCalendarMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The same array instance is returned each time, not a copy.
    ''' </summary>
    Friend Property namespaces() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pisnamespaces
        End Get
        Set(ByVal Value As System.Array)
            pisnamespaces = Value
        End Set
    End Property

    Friend Property newMailMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return pianewMail
        End Get
        Set(ByVal Value As System.Array)
            pianewMail = Value
        End Set
    End Property

    Friend Property fileOpenMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piafileOpen
        End Get
        Set(ByVal Value As System.Array)
            piafileOpen = Value
        End Set
    End Property

    Friend Property moveFolderMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piamoveFolder
        End Get
        Set(ByVal Value As System.Array)
            piamoveFolder = Value
        End Set
    End Property

    Friend Property insertMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piainsert
        End Get
        Set(ByVal Value As System.Array)
            piainsert = Value
        End Set
    End Property

    Friend Property searchMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piasearch
        End Get
        Set(ByVal Value As System.Array)
            piasearch = Value
        End Set
    End Property

    Friend Property contactMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piacontact
        End Get
        Set(ByVal Value As System.Array)
            piacontact = Value
        End Set
    End Property

    Friend Property businessCardMRU() As System.Array

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piabusinessCard
        End Get
        Set(ByVal Value As System.Array)
            piabusinessCard = Value
        End Set
    End Property

    Friend Property confirmAddress() As Integer

        'objet actualisé à la sortie de l'écriture du courrier
        Get
            Return piiconfirmAddress
        End Get
        Set(ByVal Value As Integer)
            piiconfirmAddress = Value
        End Set
    End Property

End Class

End Namespace
