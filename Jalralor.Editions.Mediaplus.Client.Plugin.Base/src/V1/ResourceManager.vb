Imports System.Resources
Imports Jalralor.Editions.Common.Exceptions

Namespace V1
    ''' <summary>
    ''' Classe ResourceManager de base
    ''' </summary>
    ''' <remarks>L'utilisation de cette classe est déprécié depuis avec la version 1.1 de la base des plugins</remarks>
    Public Class ResourceManager
        Implements IDisposable

#Region "Members"

        Private pioTypedResMan As System.Resources.ResourceManager
        Private pioBaseResMan As System.Resources.ResourceManager
        Private disposedValue As Boolean
        ''' <summary>
        ''' Shared across all instances, so the first instance to load sets the component language
        ''' for every plugin in the process.
        ''' </summary>
        Private Shared pioPluginResMan As System.Resources.ResourceManager = Nothing
        Private Shared pioInstanceCount As Integer = 0
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' These codes are set as ErrorNumber on the wrapped exceptions, so they identify which
            ''' step failed.
            ''' </summary>
            GetResourceManager_Error = 2001625
            InitComponentLanguage_Error = 2001631
        End Enum

#End Region

#Region "INIT"

        ''' <summary>
        ''' Nouvelle instance de la class ResourceManager
        ''' </summary>
        ''' <param name="typeName">nom de type de la class pour laquelle les resources sont chargées</param>
        ''' <param name="resourceAssembly">Nom de la dll (assembly) ou sont stockées les resources</param>
        ''' <remarks>
        ''' </remarks>
        Public Sub New(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            GetResourceManager(typeName, resourceAssembly)
            System.Threading.Interlocked.Increment(pioInstanceCount)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Obtient les infos de resources à partir d'un assembly
        ''' </summary>
        ''' <param name="typeName">nom de type de la class pour laquelle les resources sont chargées</param>
        ''' <param name="resourceAssembly">Nom de la dll (assembly) ou sont stockées les resources</param>
        ''' <remarks>
        ''' </remarks>
        Protected Overridable Sub GetResourceManager(ByVal typeName As String, ByVal resourceAssembly As System.Reflection.Assembly)
            'NewTrace
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "typeName", typeName))
            ' resourceAssembly is dereferenced here, outside the Try, so Nothing raises an
            ' unwrapped exception instead of a WindowsApplicationException.
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "resourceAssembly.FullName", resourceAssembly.FullName))
            'EndTrace

            Dim strNameSpace As String = ""
            Dim strTypeName As String = ""
            Dim strBaseTypeName As String = ""

            ' Any failure below, including a type-load error from GetTypes or an empty namespace,
            ' is wrapped, traced and rethrown.
            Try
                'Recupération du namespace racine
                For Each itemType As Type In resourceAssembly.GetTypes
                    ' VB projects generate a MyApplication type in the "<root>.My" namespace. If
                    ' no such type exists, strNameSpace stays empty and the Remove below throws.
                    If itemType.Name = "MyApplication" Then
                        strNameSpace = itemType.Namespace
                        Exit For
                    End If
                Next

                'Defini la langue du plugin (de la dll principale)
                InitComponentLanguage(resourceAssembly.GetName().Name)

                'Suppression de la fin "My" du namespace. (ex 'Jalralor.Editions.Mediaplus'.jarvis.)
                strNameSpace = strNameSpace.Remove(strNameSpace.Length - 2)

                'Definition du nom complet du type génerique à charger. (ex 'Jalralor.Editions.Mediaplus'.jarvis.Data')
                strTypeName = strNameSpace & typeName
                'Definition du nom complet du type de base à charger. (ex 'Jalralor.Editions.Mediaplus'.jarvis.Base')
                strBaseTypeName = strNameSpace & "Base"

                'Chargement des ressources
                pioTypedResMan = New System.Resources.ResourceManager(strTypeName, resourceAssembly)
                ' Construction does not open the resource sets. A missing resource only surfaces
                ' when GetString is first called.
                pioBaseResMan = New System.Resources.ResourceManager(strBaseTypeName, resourceAssembly)

            Catch ex As Exception
                Dim appEx As New WindowsApplicationException("Une erreur est survenue durant le chargement d'une dll ressource", ex)
                appEx.Data.Add("resourceAssembly", resourceAssembly.Location)
                appEx.Data.Add("typeName", typeName)
                appEx.ErrorNumber = enuExceptionNumber.GetResourceManager_Error
                'NewTrace
                Trace.TraceError("Error : " & appEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
                'EndTrace
                Throw appEx
            End Try

            'NewTrace
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
            'EndTrace
        End Sub

        ''' <summary>
        ''' Initialise la langue du composant
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private Sub InitComponentLanguage(ByVal dllName As String)
            Dim lngCode As String

            ' Only the first instance computes the language. Later instances keep it even if their
            ' dll name carries another suffix, until the last live instance is disposed.
            If Not pioPluginResMan Is Nothing Then
                Exit Sub
            End If
            'NewTrace
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
            Trace.Indent()
            'EndTrace

            Try
                ' The code is the text after the last dot, lowercased: "X.Plugin.fr-en" gives
                ' "fr-en". With no dot, LastIndexOf returns -1, so the whole name is used.
                lngCode = dllName.Substring(dllName.LastIndexOf("."c) + 1).ToLower()
                ' Only "fr-en" and "nl-en" are shortened. Any other code longer than two
                ' characters is kept as it is in the resource name.
                If lngCode.Length > 2 Then
                    If lngCode = "fr-en" Then
                        lngCode = "fr"
                    End If
                    If lngCode = "nl-en" Then
                        lngCode = "nl"
                    End If
                End If

                'NewTrace
                Trace.TraceInformation("Language component : " & lngCode)
                'EndTrace

                If Not String.IsNullOrEmpty(lngCode) Then
                    ' The plugin strings are looked up in this base assembly, not in the plugin
                    ' assembly. A dll name ending in a dot yields an empty code and leaves the
                    ' field Nothing.
                    pioPluginResMan = New System.Resources.ResourceManager("Jalralor.Editions.Mediaplus.Client.Plugin.Base.plugin_" & lngCode, System.Reflection.Assembly.GetExecutingAssembly())
                End If
            Catch ex As Exception
                ' This error is logged but not rethrown, so GetResourceManager still goes on to
                ' load the typed and base resources.
                Dim appEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la définition de la langue du composant", ex)
                appEx.ErrorNumber = enuExceptionNumber.InitComponentLanguage_Error
                'NewTrace
                Trace.TraceError("Error : " & appEx.ToString)
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
                'EndTrace
                Exit Sub
            End Try

            'NewTrace
            Trace.Unindent()
            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType().ToString, System.Reflection.MethodBase.GetCurrentMethod().ToString))
            'EndTrace
        End Sub

        ''' <summary>
        ''' Retourne la valeur stockée dans le fichier de resources
        ''' </summary>
        ''' <param name="name">Nom de resources</param>
        ''' <returns></returns>
        ''' <remarks>La valeur retournée est celle du fichier de resources du plugin en cours
        ''' s'il n'y a pas de valeur pour ce plugin, la valeur provient du fichier de base</remarks>
        Public Overridable Function GetStringValue(ByVal name As String) As String
            Dim res As String = ""

            res = GetTypedStringValue(name)
            ' An empty typed value counts as missing, so a key deliberately set to "" in the
            ' plugin file still falls back to the base text.
            If res.Length = 0 Then
                res = GetBaseStringValue(name)
            End If

            Return res
        End Function

        ''' <summary>
        ''' Retourne la valeur stockée dans le fichier de resources de base
        ''' </summary>
        ''' <param name="name">Nom de resources</param>
        ''' <returns></returns>
        ''' <remarks>La valeur retournée est celle du fichier de resources de base du plugin en cours</remarks>
        Public Overridable Function GetBaseStringValue(ByVal name As String) As String
            Dim res As String = ""

            res = pioBaseResMan.GetString(name)
            ' In VB, comparing a String to Nothing is also true for "". Both a missing key and an
            ' empty value end as "", so callers never receive Nothing.
            If res = Nothing Then
                res = ""
            End If
            Return res
        End Function

        ''' <summary>
        ''' Retourne la valeur stockée dans le fichier de resources spécifique du plugin en cours
        ''' </summary>
        ''' <param name="name">Nom de resources</param>
        ''' <returns></returns>
        ''' <remarks>La valeur retournée est celle du fichier de resources spécifique du plugin en cours.
        ''' Si c'est vide la valeur retournée est vide.</remarks>
        Public Overridable Function GetTypedStringValue(ByVal name As String) As String
            Dim res As String = ""

            res = pioTypedResMan.GetString(name)
            If res = Nothing Then
                res = ""
            End If
            Return res
        End Function

        ''' <summary>
        ''' Retourne la valeur stockée dans le fichier de resources spécifique du plugin en cours
        ''' </summary>
        ''' <param name="name">Nom de resources</param>
        ''' <returns></returns>
        ''' <remarks>La valeur retournée est celle du fichier de resources spécifique du plugin généric i.e. : (/inapps , /desktop ou autres).
        ''' Si c'est vide la valeur retournée est vide.</remarks>
        Friend Shared Function GetPluginStringValue(ByVal name As String) As String
            Dim res As String = ""

            ' This needs a prior instance to have set the shared manager. Otherwise, and after the
            ' last live instance is disposed, the field is Nothing here.
            res = pioPluginResMan.GetString(name)
            If res = Nothing Then
                res = ""
            End If
            Return res
        End Function

#End Region

#Region "IDisposable Support"

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
            End If

            If Not pioBaseResMan Is Nothing Then
                pioBaseResMan = Nothing
            End If
            If Not pioTypedResMan Is Nothing Then
                pioTypedResMan = Nothing
            End If
            ' The shared field is cleared only when the last live instance is disposed. The next new
            ' instance recomputes the language from its own dll name.
            If Not disposedValue AndAlso System.Threading.Interlocked.Decrement(pioInstanceCount) <= 0 Then
                pioPluginResMan = Nothing
            End If

            disposedValue = True
        End Sub

        ''' <summary>
        ''' Libère les resources de la classe ResourceManager toutes les resources
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
