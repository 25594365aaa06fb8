Imports Microsoft.Office.Interop.Outlook

Imports Jalralor.Editions.Mediaplus.Components.Office.V2010.Outlook.AssignedUnits.Tools.Common

Namespace Tools
    ''' <summary>
    ''' Holds one user's view, folder and mail settings as plain fields. The class only stores
    ''' values and neither checks nor applies them, so each property returns whatever a caller last
    ''' set.
    ''' </summary>
    Friend Class UserParameters

#Region "Member"
        Private pisActiveFolderEntryId As String
        Private pisActiveFolderStoreId As String
        Private piiCountExplorers As Integer
        Private pisCurrentViewName As String
        Private pienuCurrentDefaultFolderType As OlDefaultFolders
        Private pibReadingPane As enuStateReadingPane
        Private pieexplorerWindowState As OlWindowState
        Private piidaysArchive As Integer
        Private pibQuickSearch As Boolean
        Private piocurrentViewCalendarDate As Object
        Private piicurrentViewCalendarMode As Integer

        ' Personnalisation de la messagerie
        Private pisnamespaces As Array
        Private pianewMail As Array
        Private piafileOpen As Array
        Private piamoveFolder As Array
        Private piainsert As Array
        Private piasearch As Array
        Private piacontact As Array
        Private piabusinessCard As Array
        Private piiconfirmAddress As Integer
        Private pibApptReminder As Boolean
        Private pibAlwaysExpandConversations As Boolean
#End Region

#Region "Constructor"

        ''' <summary>
        ''' Fields not assigned here keep their type defaults. The folder type, reading pane, window
        ''' state and calendar mode start at 0, and the Boolean flags start at False.
        ''' </summary>
        Public Sub New()

            pisActiveFolderEntryId = ""
            pisActiveFolderStoreId = ""
            piiCountExplorers = 0
            pisCurrentViewName = ""
            ' Starts at -1 rather than 0, so a stored 0 can be told apart from a value that was
            ' never set.
            piidaysArchive = -1

            'Active la vue recherche rapide
            pibQuickSearch = False
            ' Nothing until a caller sets it. It is typed Object, so a reader must check for
            ' Nothing and convert it before treating it as a date.
            piocurrentViewCalendarDate = Nothing

            ' Personnalisation de la messagerie
            pisnamespaces = Nothing
            ' The menu lists start as Nothing, not as empty arrays. A reader must test for Nothing
            ' before using Length or indexing.
            pianewMail = Nothing
            piafileOpen = Nothing
            piamoveFolder = Nothing
            piainsert = Nothing
            piasearch = Nothing
            piacontact = Nothing
            piabusinessCard = Nothing

            ' Uses the same -1 start as daysArchive, so 0 stays a distinct stored value.
            piiconfirmAddress = -1

        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Stockage de la session dans l'explorateur en cours dans la classe paramètre utilisateur
        ''' Sécurisation
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property activeFolderEntryId() As String
            Get
                Return pisActiveFolderEntryId
            End Get
            Set(ByVal value As String)
                ' Any string, Nothing included, is stored as given. The field starts as an empty
                ' string.
                pisActiveFolderEntryId = value
            End Set
        End Property
        Friend Property daysArchive() As Integer
            Get
                Return piidaysArchive
            End Get
            Set(ByVal value As Integer)
                ' Any integer is accepted, including values below -1.
                piidaysArchive = value
            End Set
        End Property

        ''' <summary>
        ''' En fonction un dossier de la bonne session
        ''' Accès à partir d'un item récupéré de la session active
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property activeFolderStoreId() As String
            Get
                Return pisActiveFolderStoreId
            End Get
            Set(ByVal value As String)
                pisActiveFolderStoreId = value
            End Set
        End Property
        ''' <summary>
        ''' Vue active dans l'explorer en cours
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property currentViewName() As String
            Get
                Return pisCurrentViewName
            End Get
            Set(ByVal value As String)
                pisCurrentViewName = value
            End Set
        End Property
        Friend Property currentDefaultFolderType() As OlDefaultFolders
            Get
                Return pienuCurrentDefaultFolderType
            End Get
            Set(ByVal value As OlDefaultFolders)
                pienuCurrentDefaultFolderType = value
            End Set
        End Property
        ''' <summary>
        ''' Compteur d'activation d'explorateur
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property countExplorers() As Integer
            Get
                Return piiCountExplorers
            End Get
            Set(ByVal value As Integer)
                ' No bounds are enforced, so the counter can be set negative. Incrementing and
                ' resetting it is left to callers.
                piiCountExplorers = value
            End Set
        End Property
        ''' <summary>
        ''' The constructor leaves this at the enum's zero value, so it matches the real pane only
        ''' after a caller stores it.
        ''' </summary>
        Friend Property readingPane() As enuStateReadingPane
            Get
                Return pibReadingPane
            End Get
            Set(ByVal value As enuStateReadingPane)
                pibReadingPane = value
            End Set
        End Property
        Friend Property explorerWindowState() As OlWindowState
            Get
                Return pieexplorerWindowState
            End Get
            Set(ByVal value As OlWindowState)
                pieexplorerWindowState = value
            End Set
        End Property
        ''' <summary>
        ''' Sauvegarde de l'activation de la recherche rapide
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property quickSearch() As Boolean
            Get
                Return pibQuickSearch
            End Get
            Set(ByVal value As Boolean)
                pibQuickSearch = value
            End Set
        End Property
        ''' <summary>
        ''' Stockage de la date de début affichée sur la vue de planification
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property currentViewCalendarDate() As Object
            Get
                Return piocurrentViewCalendarDate
            End Get
            Set(ByVal value As Object)
                ' Accepts any object; nothing checks that the value is a date.
                piocurrentViewCalendarDate = value
            End Set
        End Property
        ''' <summary>
        ''' Mode planification affiché dans la vue de planification
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property currentViewCalendarMode() As Integer
            Get
                Return piicurrentViewCalendarMode
            End Get
            Set(ByVal value As Integer)
                piicurrentViewCalendarMode = value
            End Set
        End Property
        ''' <summary>
        ''' Namespaces sauvegardés
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property namespaces() As Array
            Get
                ' The same Array reference is returned, not a copy. Changes a caller makes to its
                ' elements are therefore seen by every other reader.
                Return pisnamespaces
            End Get
            Set(ByVal value As Array)
                pisnamespaces = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property newMailMRU() As Array
            Get
                Return pianewMail
            End Get
            Set(ByVal value As Array)
                ' Keeps the caller's array reference, so later changes the caller makes to that
                ' array show through this property. The same applies to every list property below.
                pianewMail = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property fileOpenMRU() As Array
            Get
                Return piafileOpen
            End Get
            Set(ByVal value As Array)
                piafileOpen = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property moveFolderMRU() As Array
            Get
                Return piamoveFolder
            End Get
            Set(ByVal value As Array)
                piamoveFolder = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property insertMRU() As Array
            Get
                Return piainsert
            End Get
            Set(ByVal value As Array)
                piainsert = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property searchMRU() As Array
            Get
                Return piasearch
            End Get
            Set(ByVal value As Array)
                piasearch = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property contactMRU() As Array
            Get
                Return piacontact
            End Get
            Set(ByVal value As Array)
                piacontact = value
            End Set
        End Property
        ''' <summary>
        ''' Liste des dossiers affichés menu
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property businessCardMRU() As Array
            Get
                Return piabusinessCard
            End Get
            Set(ByVal value As Array)
                piabusinessCard = value
            End Set
        End Property
        ''' <summary>
        ''' Confirmation de l'ajout du nom d'expéditeur dans le carnet d'adresse
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property confirmAddress() As Integer
            Get
                Return piiconfirmAddress
            End Get
            Set(ByVal value As Integer)
                piiconfirmAddress = value
            End Set
        End Property
        ''' <summary>
        ''' Activation du rappel des rendez-vous
        ''' </summary>
        ''' <remarks></remarks>
        Friend Property apptReminder() As Boolean
            Get
                Return pibApptReminder
            End Get
            Set(ByVal value As Boolean)
                pibApptReminder = value
            End Set
        End Property
#End Region

    End Class
End Namespace
