Namespace Tools
    ''' <summary>
    ''' Classe gérant les paramètres utilisateurs
    ''' </summary>
    ''' <remarks></remarks>
    Public Class UserParameters

#Region "Déclaration des énumérés"

#End Region

#Region "Déclaration des constantes"

#End Region

#Region "Déclaration des variables privées"
        ''' <summary>
		''' Chemin d'accès de l'ancien document
		''' </summary>
		Private pisOldDocumentPath As String = ""

		''' <summary>
		''' Chemin d'accès de l'ancien modèle
		''' </summary>
		Private pisOldTemplatePath As String = ""

		''' <summary>
		''' Affichage des info bulles
		''' </summary>
		Private pisDisplayToolTips As String = ""

		''' <summary>
		''' Vérification de l'orthographe
		''' </summary>
		Private pibShowSpelling As Boolean

		''' <summary>
		''' Vérification de la grammaire
		''' </summary>
		Private pibShowGrammatical As Boolean

		''' <summary>
		''' Affichage de la barre de défilement vertical
		''' </summary>
		Private pibDisplayVerticalScrollBar As Boolean

		''' <summary>
		''' Affichage des infos-bulles sur la barre d'outil
		''' </summary>
		Private pibDisplayScreenTips As Boolean

		''' <summary>
		''' Nombre de paragraphes à afficher
		''' </summary>
        Private piiNumberParagraph As Integer = 0

		''' <summary>
		''' Taille par défaut des enveloppes
		''' </summary>
		Private pisDefaultSize As String = ""

		''' <summary>
		''' Adresse de la société
		''' </summary>
		Private pisUserAddress As String = ""

		''' <summary>
		''' Sécurité SQL
		''' </summary>
		Private pisSqlSecurity As String = ""

		''' <summary>
		''' Afficher l'espace réservé à l'image
		''' </summary>
		Private pibShowPicturePlaceHolder As Boolean


        ''' <summary>
        ''' Initiales
        ''' </summary>
        Private pisUserInitials As String = String.Empty

        ''' <summary>
        '''Nom de l'utilisateur
        ''' </summary>
        Private pisUserName As String = String.Empty

        ''' <summary>
        ''' Etiquette par défaut à utiliser
        ''' </summary>
        Private pisDefaultLabelName As String = String.Empty

        ''' <summary>
        ''' Type de document principal
        ''' </summary>
        Private piiMainDocumentType As Integer = 0
#End Region


#Region "Déclaration des variables publiques"

#End Region

#Region "Déclaration des propriétés publiques"
        ''' <summary>
		''' Retourne ou défini le chemin d'accès du dernier document ouvert
		''' </summary>
		''' <value>Retourne ou défini le chemin d'accès du dernier document ouvert</value>
		''' <returns>Retourne ou défini le chemin d'accès du dernier document ouvert</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property OldDocumentPath() As String
			Get
				' This is a plain property bag with no validation. String fields start empty
				' rather than Nothing, so a getter returns an empty string until a value is set.
				Return pisOldDocumentPath
			End Get
			Set(ByVal vValue As String)
				' Any value is stored as given, including Nothing, which later getters then
				' return.
				pisOldDocumentPath = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini le chemin d'accès du dernier modèle ouvert
		''' </summary>
		''' <value>Retourne ou défini le chemin d'accès du dernier modèle ouvert</value>
		''' <returns>Retourne ou défini le chemin d'accès du dernier modèle ouvert</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property OldTemplatePath() As String
			Get
				Return pisOldTemplatePath
			End Get
			Set(ByVal vValue As String)
				pisOldTemplatePath = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini le chemin d'accès de l'affichage des infos-bulles
		''' </summary>
		''' <value>Retourne ou défini le chemin d'accès de l'affichage des infos-bulles</value>
		''' <returns>Retourne ou défini le chemin d'accès de l'affichage des infos-bulles</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property DisplayToolTips() As String
			Get
				' This is held as text, not as a Boolean. No conversion or check is made on read
				' or write.
				Return pisDisplayToolTips
			End Get
			Set(ByVal vValue As String)
				' Any text is accepted, including Nothing.
				pisDisplayToolTips = vValue
			End Set
		End Property
		''' <summary>
		''' Retourne ou défini l'état de la vérification de l'orthographe
		''' </summary>
		''' <value>Retourne ou défini l'état de la vérification de l'orthographe</value>
		''' <returns>Retourne ou défini l'état de la vérification de l'orthographe</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property ShowSpelling() As Boolean
			Get
				' Boolean fields have no initializer, so they read False until set.
				Return pibShowSpelling
			End Get
			Set(ByVal vValue As Boolean)
				pibShowSpelling = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini l'état de la vérification de la grammaire
		''' </summary>
		''' <value>Retourne ou défini l'état de la vérification de la grammaire</value>
		''' <returns>Retourne ou défini l'état de la vérification de la grammaire</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property ShowGrammatical() As Boolean
			Get
				Return pibShowGrammatical
			End Get
			Set(ByVal vValue As Boolean)
				pibShowGrammatical = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini l'état de l'affichage de la barre de défilement vertical
		''' </summary>
		''' <value>Retourne ou défini l'état de l'affichage de la barre de défilement vertical</value>
		''' <returns>Retourne ou défini l'état de la vérification de la grammaire</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property DisplayVerticalScrollBar() As Boolean
			Get
				Return pibDisplayVerticalScrollBar
			End Get
			Set(ByVal vValue As Boolean)
				pibDisplayVerticalScrollBar = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini l'affichage d'infos-bulles sur la barre d'outil
		''' </summary>
		''' <value>Retourne ou défini l'affichage d'infos-bulles sur la barre d'outil</value>
		''' <returns>Retourne ou défini l'affichage d'infos-bulles sur la barre d'outil</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property DisplayScreenTips() As Boolean
			Get
				Return pibDisplayScreenTips
			End Get
			Set(ByVal vValue As Boolean)
				pibDisplayScreenTips = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini le nombre de paragraphe à afficher 
		''' </summary>
		''' <value>Retourne ou défini le nombre de paragraphe à afficher </value>
		''' <returns>Retourne ou défini le nombre de paragraphe à afficher </returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property NumberParagraph() As Integer
			Get
				Return piiNumberParagraph
			End Get
			Set(ByVal vValue As Integer)
				' Any Integer is accepted, including zero and negative values. The default is 0.
				piiNumberParagraph = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini la taille par défaut des enveloppes 
		''' </summary>
		''' <value>Retourne ou défini la taille par défaut des enveloppes</value>
		''' <returns>Retourne ou défini la taille par défaut des enveloppes</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property DefaultEnvelopeSize() As String
			Get
				Return pisDefaultSize
			End Get
			Set(ByVal vValue As String)
				' Backs the field pisDefaultSize. The text is stored without checking that it
				' matches a known envelope size.
				pisDefaultSize = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini l'adresse de la société 
		''' </summary>
		''' <value>Retourne ou défini l'adresse de la société</value>
		''' <returns>Retourne ou défini l'adresse de la société</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property UserAddress() As String
			Get
				Return pisUserAddress
			End Get
			Set(ByVal vValue As String)
				' Free text with no format check. Line breaks or an empty value are kept as given.
				pisUserAddress = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini la sécurité SQL 
		''' </summary>
		''' <value>Retourne ou défini la sécurité SQL</value>
		''' <returns>Retourne ou défini la sécurité SQL</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property SqlSecurity() As String
			Get
				Return pisSqlSecurity
			End Get
			Set(ByVal vValue As String)
				' Kept as free text. Nothing here interprets or validates the value.
				pisSqlSecurity = vValue
			End Set
		End Property

		''' <summary>
		''' Retourne ou défini l'affichage de l'espace réservé à l'image 
		''' </summary>
		''' <value>Retourne ou défini l'affichage de l'espace réservé à l'image</value>
		''' <returns>Retourne ou défini l'affichage de l'espace réservé à l'image</returns>
		''' <remarks>système de propriété(Accesseurs Get et Set)</remarks>
		Public Property ShowPicturePlaceHolder() As Boolean
			Get
				Return pibShowPicturePlaceHolder
			End Get
			Set(ByVal vValue As Boolean)
				pibShowPicturePlaceHolder = vValue
			End Set
        End Property

        ''' <summary>
        ''' Initiales de l'utilisateur
        ''' </summary>
        ''' <value>initiales de l'utilisateur</value>
        ''' <returns>Retourne les intiales de l'utilisateur</returns>
        ''' <remarks></remarks>
        Public Property UserInitials() As String
            Get
                Return pisUserInitials
            End Get
            Set(ByVal value As String)
                ' No length or format rule is applied to the initials. The field starts as
                ' String.Empty.
                pisUserInitials = value
            End Set
        End Property

        ''' <summary>
        ''' Nom de l'utilisateur
        ''' </summary>
        ''' <value>Initiales de l'utilisateur</value>
        ''' <returns>Retourne le nom de l'utilisateur</returns>
        ''' <remarks></remarks>
        Public Property UserName() As String
            Get
                Return pisUserName
            End Get
            Set(ByVal value As String)
                ' Stored as given. The field starts as String.Empty, so an unset name reads as
                ' empty, not Nothing.
                pisUserName = value
            End Set
        End Property

        ''' <summary>
        ''' Etiquette par défaut à utiliser
        ''' </summary>
        ''' <value>Etiquette par défaut à utiliser</value>
        ''' <returns>Retourne l'etiquette par défaut à utiliser</returns>
        ''' <remarks></remarks>
        Public Property MailingLabelDefaultLabelName() As String
            Get
                ' Backs the field pisDefaultLabelName. It returns String.Empty until a label name
                ' is set.
                Return pisDefaultLabelName
            End Get
            Set(ByVal value As String)
                pisDefaultLabelName = value
            End Set
        End Property

        ''' <summary>
        ''' Type de document principal
        ''' </summary>
        ''' <value>Type de document principal</value>
        ''' <returns>Retourne le type de document principal</returns>
        ''' <remarks></remarks>
        Public Property MailMergeMainDocumentType() As Integer
            Get
                Return piiMainDocumentType
            End Get
            Set(ByVal value As Integer)
                ' Any Integer is stored without a range check. The default is 0 until a value is
                ' assigned.
                piiMainDocumentType = value
            End Set
        End Property
#End Region

#Region "Implémentation des fonctions privées"

#End Region

#Region "Implémentation des procedures privées"

#End Region

#Region "Implémentation des fonctions publiques"

#End Region

#Region "Implémentation des procedures publiques"

#End Region


    End Class
End Namespace
