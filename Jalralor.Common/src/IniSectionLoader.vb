' Reads INI files through the ANSI Win32 profile functions. GetPrivateProfileString returns one
' key's value, trimmed, or an empty string when the key is absent because the default passed is
' "". GetAllSections reads the NUL-separated list of section names into a byte buffer and splits
' it into a Visual Basic Collection.
Imports System.Runtime.InteropServices
Imports System.Text

Public NotInheritable Class IniSectionLoader

#Region " Constantes "

    Private Const MAX_ENTRY As Integer = 32768

#End Region

#Region " Win32 API imports "

    Private Declare Function APIGetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpDefault As String, _
         ByVal lpReturnedString As StringBuilder, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer

    Private Declare Function APIGetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" _
        (ByVal lpszReturnBuffer() As Byte, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer

#End Region

#Region " Accès aux données des fichiers INI "
    Public Shared Function GetPrivateProfileString(ByVal sectionName As String, ByVal keyName As String, ByVal fileName As String) As String
        ' Values longer than the 16384-character buffer are truncated by the API; the returned
        ' count is not used.
        Dim sb As New StringBuilder(16384)
        Dim result As Integer
        result = APIGetPrivateProfileString(sectionName, keyName, "", sb, sb.Capacity, fileName)
        Return sb.ToString.Trim()
    End Function

    Public Shared Function GetAllSections(ByVal siFileName As String) As Collection
        ' Dim with MAX_ENTRY allocates MAX_ENTRY + 1 bytes while only MAX_ENTRY is reported to the
        ' API, so the last byte always stays zero.
        Dim baBuffer(MAX_ENTRY) As Byte
        Dim i As Integer

        APIGetPrivateProfileSectionNames(baBuffer, MAX_ENTRY, siFileName)

        ' ASCII decoding turns any byte above 127 into "?".
        Dim sSection As String = System.Text.Encoding.ASCII.GetString(baBuffer)
        ' "A\0B\0\0..." trims to "A\0B" and splits to {"A", "B"}; a file with no sections leaves
        ' the buffer all zeros, which trims to "" and yields one empty name.
        Dim as_sSection() As String = sSection.Trim(New Char() {Chr(0)}).Split(Chr(0))

        Dim colSections As New Collection
        ' The Collection is 1-based, so the first section is item 1.
        For i = 0 To as_sSection.Length - 1
            colSections.Add(as_sSection(i))
        Next

        Return colSections
    End Function
#End Region

End Class
