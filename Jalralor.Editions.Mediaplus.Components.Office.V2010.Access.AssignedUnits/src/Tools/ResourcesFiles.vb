Namespace Tools
    ''' <summary>
    ''' Names of the resource keys that AU1x5619 reads through ResourceManager.GetStringValue.
    ''' </summary>
    Public NotInheritable Class ResourcesFiles
        ''' <summary>
        ''' Each constant's value is its own name, and that string is the key looked up in the
        ''' resources, so a value and its resource key must stay spelled the same or the lookup
        ''' finds nothing.
        ''' </summary>
        Public Const File_SourceName_1 As String = "File_SourceName_1"
        Public Const File_DestinationName_1 As String = "File_DestinationName_1"
        Public Const var_queryArticles_Name As String = "var_queryArticles_Name"
        Public Const var_tableCommandes_Name As String = "var_tableCommandes_Name"
        Public Const var_tableContacts_Name As String = "var_tableContacts_Name"
        Public Const var_tableArticles_Name As String = "var_tableArticles_Name"
        Public Const var_tableLignesCommandes_Name As String = "var_tableLignesCommandes_Name"
        Public Const var_fieldDesign_Name As String = "var_fieldDesign_Name"
        Public Const var_fieldDateCom_Name As String = "var_fieldDateCom_Name"
        Public Const var_fieldPrix_Name As String = "var_fieldPrix_Name"
        Public Const var_fieldVendeur_Name As String = "var_fieldVendeur_Name"

        ''' <summary>
        ''' The private constructor and NotInheritable leave this class as a holder of constants
        ''' that is never instantiated or extended.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace Tools
    ''' <summary>
    ''' Names of the answer messages (resource keys) that AU1x5619's Test reads.
    ''' </summary>
    Public NotInheritable Class HtmlResponses
        ''' <summary>
        ''' Six answer keys, A to F, follow the same rule as ResourcesFiles: each value is the
        ''' constant's own name and is also the resource key.
        ''' </summary>
        Public Const Html_Response_A As String = "Html_Response_A"
        Public Const Html_Response_B As String = "Html_Response_B"
        Public Const Html_Response_C As String = "Html_Response_C"
        Public Const Html_Response_D As String = "Html_Response_D"
        Public Const Html_Response_E As String = "Html_Response_E"
        Public Const Html_Response_F As String = "Html_Response_F"

        ''' <summary>
        ''' This private constructor keeps the class from being instantiated, as in ResourcesFiles.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
