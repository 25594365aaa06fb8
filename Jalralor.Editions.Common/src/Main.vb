Imports System.Text

''' <summary>
''' Classe utilitaire renfermant des méthodes statiques non regroupables en classes cohérentes
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class Main

#Region "Déclarations constantes/variables"

    ''' <summary>
    ''' Byte size passed to the section-name call below. The array is declared with this as its
    ''' upper bound, so it holds one byte more than the size passed.
    ''' </summary>
    Private Const MAX_ENTRY As Integer = 32768

#End Region

#Region "Déclaration Net Framework"

    ''' <summary>
    ''' ANSI entry point, so values are read through the system code page and characters outside
    ''' it come back altered.
    ''' </summary>
    Private Declare Function APIGetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (
                            ByVal lpApplicationName As String,
                            ByVal lpKeyName As String,
                            ByVal lpDefault As String,
                            ByVal lpReturnedString As System.Text.StringBuilder,
                            ByVal nSize As Integer,
                            ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Fills the buffer with section names, each followed by a null byte, with an extra null
    ''' after the last one. The unused rest of the buffer stays zero.
    ''' </summary>
    Declare Function APIGetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

#End Region

#Region "Methodes partagées"

    ''' <summary>
    ''' Récupérer une valeur dans un fichier INI - mode sans cache
    ''' </summary>
    ''' <param name="siSection">Nom de la section</param>
    ''' <param name="siKey">Nom de la clé</param>
    ''' <param name="siFileName">Chemin et nom du fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPrivateProfileString(siSection As String, siKey As String, siFileName As String) As String

        ' Reads from disk on every call. A missing file, section or key gives an empty string
        ' because the default passed is empty. Surrounding spaces are trimmed.
        Dim nbChars As Integer
        Dim sb As New StringBuilder(8192)
        Dim siDefault As String = ""

        ' Values longer than the 8192-character buffer are cut to fit. The returned character
        ' count is not used.
        nbChars = APIGetPrivateProfileString(siSection, siKey, siDefault, sb, sb.Capacity, siFileName)

        Return sb.ToString.Trim
    End Function

    ''' <summary>
    ''' Récupérer une valeur dans un fichier INI - mode avec cache
    ''' </summary>
    ''' <param name="sectionName">Nom de la section</param>
    ''' <param name="keyName">Nom de la clé</param>
    ''' <param name="fileName">Chemin et nom du fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPrivateProfileString(sectionName As String, keyName As String, fileName As String, ByRef oCache As System.Web.Caching.Cache, nCacheSlidingExpiration As Integer) As String

        ' Cached read keyed on file, section and key joined with "_".
        Dim oCachedValue As Object
        Dim siValue As String = ""
        Dim siCacheKey As String = fileName & "_" & sectionName & "_" & keyName
        oCachedValue = oCache.Item(siCacheKey)

        If Not IsNothing(oCachedValue) Then siValue = oCachedValue.ToString

        ' An empty value counts as not cached, so missing or empty keys go back to the file on
        ' every call.
        If siValue.Length = 0 Then

            siValue = GetPrivateProfileString(sectionName, keyName, fileName)
            ' Cache.Add leaves an existing entry under the same key in place. The expiry is
            ' absolute, not sliding: with nCacheSlidingExpiration = 300 the value is dropped
            ' five minutes after it was added, however often it is read.
            oCache.Add(siCacheKey, siValue, Nothing, Now.AddSeconds(nCacheSlidingExpiration), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Normal, Nothing)

        End If

        Return siValue

    End Function

    ''' <summary>
    ''' Récupérer une valeur dans un fichier INI - mode avec cache
    ''' </summary>
    ''' <param name="sectionName">Nom de la section</param>
    ''' <param name="keyName">Nom de la clé</param>
    ''' <param name="fileName">Chemin et nom du fichier</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPrivateProfileString(sectionName As String, keyName As String, fileName As String, ByRef oCache As System.Web.Caching.Cache) As String

        Dim oCachedValue As Object
        Dim siValue As String = ""
        Dim siCacheKey As String = fileName & "_" & sectionName & "_" & keyName
        oCachedValue = oCache.Item(siCacheKey)

        If Not IsNothing(oCachedValue) Then siValue = oCachedValue.ToString

        If siValue.Length = 0 Then

            siValue = GetPrivateProfileString(sectionName, keyName, fileName)
            ' The entry lives until the INI file changes or the cache evicts it. There is no
            ' time limit.
            oCache.Insert(siCacheKey, siValue, New System.Web.Caching.CacheDependency(fileName), System.Web.Caching.Cache.NoAbsoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, Nothing)

        End If

        Return siValue

    End Function

    ''' <summary>
    ''' Récupère toutes les sections d'un fichier .ini
    ''' </summary>
    ''' <param name="siFileName"></param>
    ''' <returns>Collection(Of String)</returns>
    ''' <remarks></remarks>
    Public Function GetAllSections(siFileName As String) As Collection

        ' Returns a 1-based VB Collection of section names in file order.
        Dim nCount As Integer
        Dim olSections As Collection
        Dim oabys(MAX_ENTRY) As Byte
        Dim sectionInfos As String
        Dim sectionNames() As String

        APIGetPrivateProfileSectionNames(oabys, MAX_ENTRY, siFileName)

        ' ASCII decoding turns any byte above 127 into "?", so non-ASCII section names do not
        ' round-trip.
        sectionInfos = System.Text.Encoding.ASCII.GetString(oabys)
        ' Trimming the null padding before splitting leaves only the names. A missing or empty
        ' file gives an all-zero buffer, which yields one empty string in the collection
        ' rather than none.
        sectionNames = sectionInfos.Trim(vbNullChar).Split(vbNullChar)

        olSections = New Collection
        For nCount = 0 To sectionNames.Length - 1

            olSections.Add(sectionNames(nCount))

        Next nCount

        Return olSections

    End Function

    ''' <summary>
    ''' Contrôle et ajoute le séparateur du type de chemin spécifié
    ''' </summary>
    ''' <param name="soPath"></param>
    ''' <param name="eiPathType"></param>
    ''' <remarks></remarks>
    Public Sub CheckPathSyntax(ByRef soPath As String, eiPathType As enuTypePath)

        Dim siSeparator As String = ""

        Select Case eiPathType
            Case enuTypePath.Physical : siSeparator = "\"
            Case enuTypePath.URL : siSeparator = "/"
        End Select

        ' The separator is appended only when the path does not already end with it, and an
        ' empty path becomes just the separator. Any other enum value leaves the path
        ' unchanged.
        If Not Right(soPath, 1) = siSeparator Then soPath += siSeparator

    End Sub

    ''' <summary>
    ''' Récupère une constante JALRALOR
    ''' </summary>
    ''' <param name="eiConstante">AUcun</param>
    ''' <value>Constante JALRALOR</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property ConstanteValue(eiConstante As enuConstantesList) As String
        Get
            ' Default property, so an instance can be indexed directly with an
            ' enuConstantesList value. Unlisted values return an empty string, and every
            ' value, numeric ones included, comes back as text.
            Select Case eiConstante

                Case enuConstantesList.InfosGeneralSeparator : Return "#"

                Case enuConstantesList.BddLicAccessKeyFieldName : Return "SrvLic_MplusAccessKey"

                Case enuConstantesList.LicenceNbMinBeforeCheckAccessDenied : Return "13"

                Case enuConstantesList.BddBddVersionFieldName : Return "VersionBdd"
                Case enuConstantesList.BddBddSystemFieldName : Return "VersionSystem"
                Case enuConstantesList.BddClientPersonalFolderFieldName : Return "Client_PersonalFolder"
                Case enuConstantesList.BddSystemStateFieldName : Return "StateMask"

                    ' Plugin Direct SQL + WebServices
                Case enuConstantesList.Plugin_ErrorAlert : Return "#JALRALOR_ERREUR#"
                Case enuConstantesList.Plugin_NoError : Return "#JALRALOR_OK#"
                Case enuConstantesList.Plugin_Separator_Major : Return "|"
                Case enuConstantesList.Plugin_Separator_Minor : Return "^"
                Case enuConstantesList.Plugin_Separator_SubMinor : Return "¤"
                Case enuConstantesList.Plugin_Separator_SubMinor2 : Return "{"

                Case enuConstantesList.RegKeyBddName : Return "SQLDbName"
                Case enuConstantesList.RegKeyBddPassword : Return "SQLUserPassword"
                Case enuConstantesList.RegKeyBddUserName : Return "SQLUserName"
                Case enuConstantesList.RegKeyBddServer : Return "SQLServer"
                Case enuConstantesList.RegKeyBddSSPI : Return "SQLSSPI"
                Case enuConstantesList.RegKeyBddPort : Return "SQLPort"
                Case enuConstantesList.RegKeyBddTimeOut : Return "SQLTimeout"
                Case enuConstantesList.RegKeyValuePathInstallWWW : Return "PathInstallWWW"
                Case enuConstantesList.RegKeyValueInstallPath : Return "Chemin Install"
                Case enuConstantesList.RegKeyValueLangue : Return "Langue"
                Case enuConstantesList.RegKeyIhmServerRootName : Return "MEDIA Plus\IHM Server"
                Case enuConstantesList.RegKeyMMCValueLicLoc : Return "LicLock" ' Fichiers locaux
                Case enuConstantesList.MMC_LicencesREGValueShowType : Return "InetLic" ' Fichiers Distants

                Case enuConstantesList.AdminParam_FileName : Return "param.ini"

                Case enuConstantesList.Multisite_SectionBaseCookieName : Return "BaseCookie"
                Case enuConstantesList.Multisite_SectionDefautName : Return "Default"
                Case enuConstantesList.Multisite_FileName : Return "multisites.ini"

                Case enuConstantesList.MultiAICC_SectionDefautName : Return "Default"
                Case enuConstantesList.MultiAICC_FileName : Return "multilms.ini"

                Case enuConstantesList.AdminParam_SectionAvancesName : Return "Avances"
                Case enuConstantesList.AdminParam_FileName : Return "param.ini"

                Case enuConstantesList.BddPkClientFieldName : Return "SrvLic_PkClient"
                Case enuConstantesList.BddPkSiteFieldName : Return "SrvLic_PkSite"

                Case Else : Return ""

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Conversion d'une date locale en date JALRALOR
    ''' </summary>
    ''' <param name="dteiLocalDateTime"></param>
    ''' <param name="soReturn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertDateToJALRALORDbl(dteiLocalDateTime As Date, ByRef soReturn As String) As Integer

        ' Writes the OLE Automation date as text with "." as the decimal mark whatever the
        ' current culture, so stored values read the same on every machine. Noon on day 36526
        ' is 36526.5, written "36526.5" even where the culture shows "36526,5". Always returns
        ' 1.
        Dim siRegionalSeparator = ""

        GetRegionalDecSeparator(siRegionalSeparator)

        soReturn = dteiLocalDateTime.ToOADate.ToString.Replace(siRegionalSeparator, ".")

        Return 1

    End Function

    ''' <summary>
    ''' Conversion d'une date JALRALOR en Date Locale
    ''' </summary>
    ''' <param name="siJALRALORDblDate"></param>
    ''' <param name="dteoReturn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertJALRALORDblToDate(siJALRALORDblDate As String, ByRef dteoReturn As Date) As Integer

        ' Inverse of ConvertDateToJALRALORDbl: the "." is swapped back to the current
        ' culture's mark before CDbl parses it. Text that is not a number makes CDbl throw
        ' InvalidCastException. A number outside the OLE date range makes FromOADate throw
        ' ArgumentException.
        Dim siRegionalSeparator = ""

        GetRegionalDecSeparator(siRegionalSeparator)

        dteoReturn = Date.FromOADate(CDbl(siJALRALORDblDate.Replace(".", siRegionalSeparator)))

        Return 1

    End Function

    ''' <summary>
    ''' Récupère le séparateur décimal du système
    ''' </summary>
    ''' <param name="soReturn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegionalDecSeparator(ByRef soReturn As String) As Integer

        ' CStr formats 0.5 with the current culture, giving "0.5" or "0,5", so the second
        ' character is the decimal mark.
        soReturn = Mid(CStr(0.5), 2, 1)

        Return 1

    End Function

#End Region

End Class
