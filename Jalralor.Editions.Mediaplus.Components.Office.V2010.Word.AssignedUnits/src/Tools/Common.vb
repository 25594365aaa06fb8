' Provides independent helpers for Word automation: reading built-in document properties (word
' count, title) through late-bound reflection, adapting a decimal string to the client culture,
' joining URL or file path segments, and taking substrings without range exceptions. The methods
' share no state. Each property reader brackets its work with TraceHelp start and end calls and
' returns a sentinel instead of throwing.
Option Explicit On

Imports Microsoft.Office.Interop.Word
Imports System.Reflection


Namespace Tools
Public Class Common

    ''' <summary>
    ''' Remplace le séparateur décimal "." par celui défini dans le paramétrage du poste client.
    ''' </summary>
    ''' <param name="sDecimalNumber">Nombre décimale à traiter</param>
    ''' <returns>Nombre Décimal</returns>
    ''' <remarks></remarks>
    Public Function convertDecimalSeparator(ByVal sDecimalNumber As String) As String
        Dim sDecimalSeparator As String = ""

        ' The separator comes from the current thread culture, so the same input can give
        ' different output on different machines.
        sDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' Every "." is replaced, for example "3.5" becomes "3,5" under a comma culture. A null
        ' input throws here.
        Return sDecimalNumber.Replace(".", sDecimalSeparator)
    End Function
    'Nombre de mots
    Public Function GetCountWords(ByVal oDocument As Document) As Integer
        Dim oBuiltInProp As Object
        Dim iCount As Integer = 0

        TraceHelp.DebutTrace(Me.GetType().ToString, "GetCountWords")

        Try
            ' The property is fetched by late-bound "item" lookup with the wdPropertyWords index,
            ' then its "value" is read. Any failure on either step falls to the catch and returns
            ' -1, which callers can tell apart from a real count of 0.
            oBuiltInProp = oDocument.BuiltInDocumentProperties.GetType().InvokeMember("item", BindingFlags.Default + BindingFlags.GetProperty, Nothing, oDocument.BuiltInDocumentProperties, New Object() {CObj(WdBuiltInProperty.wdPropertyWords)})
            iCount = oBuiltInProp.GetType().InvokeMember("value", BindingFlags.GetProperty, Nothing, oBuiltInProp, New Object() {})
            TraceHelp.FinTrace(Me.GetType().ToString, "GetCountWords", "Nombre de mots =" & iCount)
            Return iCount
        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString, "GetCountWords", "-1")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Retourne le titre du document
    ''' </summary>
    ''' <param name="oDocument"></param>
    ''' <returns>Nom du document</returns>
    ''' <remarks>Retourne une chaine vide en cas d'erreur</remarks>
    Public Function GetTitleDocument(ByVal oDocument As Document) As String

        Dim sTitle As String = ""
        Dim oBuiltInProp As Object

        TraceHelp.DebutTrace(Me.GetType().ToString, "GetTitleDocument")

        Try

            ' This uses the same late-bound lookup as the word count. An error returns "", which
            ' cannot be told apart from a blank title.
            oBuiltInProp = oDocument.BuiltInDocumentProperties.GetType().InvokeMember("item", BindingFlags.Default + BindingFlags.GetProperty, Nothing, oDocument.BuiltInDocumentProperties, New Object() {CObj(WdBuiltInProperty.wdPropertyTitle)})
            sTitle = oBuiltInProp.GetType().InvokeMember("value", BindingFlags.GetProperty, Nothing, oBuiltInProp, New Object() {})
            Trace.TraceInformation("Retour : Ok")
            TraceHelp.FinTrace(Me.GetType().ToString, "GetTitleDocument", "Titre du document = " & sTitle)
            Return sTitle

        Catch ex As Exception
            Trace.TraceError("Error : " & ex.Message)
            TraceHelp.FinTrace(Me.GetType().ToString, "GetTitleDocument", """")
            Return ""
        End Try

    End Function

    Public Function CombineUrl(ByVal sBaseUrl As String, ByVal ParamArray sPaths As String()) As String
        Dim combinedPath As String = sBaseUrl
        Dim separator As Char = "/"C


        TraceHelp.DebutTrace(Me.GetType().ToString, "CombineUrl")

        ' Trailing slashes and backslashes are trimmed so that exactly one separator is inserted
        ' before each segment.
        combinedPath = combinedPath.TrimEnd("/"c).TrimEnd("\"c)

        ' Check if the base is a file path
        Dim myUri As New Uri(sBaseUrl)
        ' The Uri is built from the untrimmed base. A relative string raises UriFormatException,
        ' which is not caught.
        If myUri.Scheme = Uri.UriSchemeFile Then
            separator = "\"c
        End If

        ' For each subpath, trim its leading separator and
        '  then append it to the path
        For Each sPath As String In sPaths
            combinedPath = [String].Format("{0}{2}{1}", combinedPath, sPath.TrimStart(separator), separator)
        Next

        TraceHelp.FinTrace(Me.GetType().ToString, "CombineUrl")
        Return combinedPath
    End Function

    Public Function safeSubstring(ByVal text As String, ByVal startIndex As Integer, ByVal length As Integer) As String
        Dim output As String = String.Empty

        Try
            ' An out-of-range start or length returns "", for example ("abc", 1, 5). A null text
            ' still throws.
            output = text.Substring(startIndex, length)

        Catch ex As ArgumentOutOfRangeException
            'Do nothing
        End Try

        Return output
    End Function
End Class
End Namespace
