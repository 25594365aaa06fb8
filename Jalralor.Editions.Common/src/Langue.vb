''' <summary>
''' Langue
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class Langue

#Region "Declarations"

    ''' <summary>
    ''' Reads texts for one language from section "Langue_&lt;ID&gt;" of an INI file. It looks
    ''' first in an optional custom file, then in the default one.
    ''' </summary>
    Private pisDefaultFileName As String = ""
    Private pisCustomFileName As String = ""
    Private pisFolder As String = ""
    Private pisDefaultFolderFile As String = ""
    Private pisCustomFolderFile As String = ""
    Private pinID As Integer = 1
    Private pisSectionName As String = ""
    ''' <summary>
    ''' Stays en-GB until an ID is set and its file supplies a culture code.
    ''' </summary>
    Private pioGlobalizationCultureInfos As New System.Globalization.CultureInfo("en-GB")
    Private pioJALRALORCommon As New Jalralor.Editions.Common.Main

#End Region

#Region "Properties"

    ''' <summary>
    ''' Recupere/modifie L'ID de la langue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ID() As Integer
        Get
            Return pinID
        End Get
        Set(oValue As Integer)

            pinID = oValue
            ' The section name must be updated before the lookup below, which reads from the
            ' new section. A missing key gives an empty code and so the invariant culture. An
            ' unknown code makes CultureInfo throw.
            pisSectionName = "Langue_" & pinID.ToString

            GlobalizationCultureInfoCode = GetLNGValue("System_Globalization_CultureInfo_Code")

        End Set
    End Property

    ''' <summary>
    ''' Recupere le nom du fichier INI de configuration
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DefaultFileName() As String
        Get
            Return pisDefaultFileName
        End Get
    End Property

    ''' <summary>
    ''' Recupere/modifie le nom du fichier INI de configuration personnalise
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CustomFileName() As String
        Get
            Return pisCustomFileName
        End Get
        Set(oValue As String)

            pisCustomFileName = oValue
            ' Built from the folder at the time of assignment. With the full-path constructor
            ' the folder is empty, so the file name alone is used.
            pisCustomFolderFile = pisFolder & pisCustomFileName

        End Set
    End Property

    ''' <summary>
    ''' Recupere le chemin du dossier ou sont stocke les fichiers de langues
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Folder() As String
        Get
            Return pisFolder
        End Get
    End Property

    ''' <summary>
    ''' Recupere/modifie le code regional
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GlobalizationCultureInfoCode() As String
        Get
            Return pioGlobalizationCultureInfos.Name
        End Get
        Set(oValue As String)
            pioGlobalizationCultureInfos = New System.Globalization.CultureInfo(oValue)
        End Set
    End Property

    ''' <summary>
    ''' Recupere/modifie l'objet CultureInfo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GlobalizationCultureInfo() As System.Globalization.CultureInfo
        Get
            Return pioGlobalizationCultureInfos
        End Get
        Set(oValue As System.Globalization.CultureInfo)
            pioGlobalizationCultureInfos = oValue
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New(siFileName_FullPath As String, niLangueID As Integer)
        ' ID is set last because its setter reads from the file path stored just before.
        pisDefaultFolderFile = siFileName_FullPath
        ID = niLangueID
    End Sub

    ''' <summary>
    ''' Without an ID the section name stays empty, so GetLNGValue(key) reads from the ""
    ''' section until ID is assigned.
    ''' </summary>
    Public Sub New(siFolder As String, siDefaultFileName As String)

        pisFolder = siFolder
        pisDefaultFileName = siDefaultFileName

        pioJALRALORCommon.CheckPathSyntax(pisFolder, enuTypePath.Physical)

        pisDefaultFolderFile = pisFolder & pisDefaultFileName

    End Sub

    Public Sub New(siFolder As String, siDefaultFileName As String, niLangueID As Integer)

        pisFolder = siFolder
        pisDefaultFileName = siDefaultFileName

        pioJALRALORCommon.CheckPathSyntax(pisFolder, enuTypePath.Physical)

        pisDefaultFolderFile = pisFolder & pisDefaultFileName

        ID = niLangueID

    End Sub

#End Region

#Region "Methodes partagees"

    ''' <summary>
    ''' Retourne une Valeur de la section en cours
    ''' </summary>
    ''' <param name="siKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLNGValue(siKey As String) As String
        Return GetLNGValue(pisSectionName, siKey)
    End Function
    ''' <summary>
    ''' Retourne une valeur dans le fichier langue
    ''' </summary>
    ''' <param name="siSection"></param>
    ''' <param name="siKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLNGValue(siSection As String, siKey As String) As String

        Dim siValue As String

        ' A value from the custom file wins only when it is non-empty. An empty or missing
        ' custom value falls back to the default file.
        If pisCustomFolderFile.Length > 0 Then

            siValue = Jalralor.Editions.Common.Main.GetPrivateProfileString(siSection, siKey, pisCustomFolderFile).Trim

            If siValue.Length > 0 Then
                Return siValue
            End If

        End If

        siValue = Jalralor.Editions.Common.Main.GetPrivateProfileString(siSection, siKey, pisDefaultFolderFile).Trim

        Return siValue

    End Function

    ''' <summary>
    ''' Recupere l'ensemble des informations langues contenues dans le fichier de config indique dans le constructeur
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLNGListe() As List(Of Langue)

        Dim oListe As New List(Of Langue)
        Dim oItem As String = ""

        For Each oItem In pioJALRALORCommon.GetAllSections(pisDefaultFolderFile)

            ' Any section whose name contains "Langue_" counts, and the rest of the name must
            ' be an integer or CInt throws. Each new entry reads its culture code from the
            ' file, so the list costs one file read per language, and the entries have no
            ' folder.
            If oItem.IndexOf("Langue_") <> -1 Then
                oListe.Add(New Jalralor.Editions.Common.Langue(pisDefaultFolderFile, CInt(oItem.Replace("Langue_", ""))))
            End If

        Next

        Return oListe

    End Function

#End Region

End Class
