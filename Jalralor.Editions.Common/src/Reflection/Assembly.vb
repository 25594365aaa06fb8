#Region "Imports"
Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
#End Region

Namespace Reflection
	''' <summary>
	''' Cette classe rassemble les routines permettant des recherches d'éléments d'espace mémoire
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class Assembly

#Region "Resolve"
        ''' <summary>
        ''' Gestion d'un délégué permettant une résolution d'assembly spécifique (application ou bibliothèques tierces utilisées par cette application)
        ''' </summary>
        ''' <param name="sender">Emetteur de l'évènement pouvant décrire un comportement</param>
        ''' <param name="args">Données contenues par l'évènement</param>
        ''' <returns>Assembly retrouvé par l'algorithme (Nothing si non trouvé)</returns>
        ''' <remarks>Ce délégué, dès l'instant où il est déclaré dans le corps d'une application, continue à intercepter les résolutions d'assemblys indéfinies</remarks>
        Public Shared Function AssemblyResolve( _
         ByVal sender As Object, _
         ByVal args As System.ResolveEventArgs) _
         As System.Reflection.Assembly
            Dim oiReturn As System.Reflection.Assembly = Nothing                ' Résultat de traitement
            Dim ocolBind As System.Reflection.Assembly()                        ' Collection des assemblys liés à notre espace mémoire
            Dim oiAss As System.Reflection.Assembly                             ' Objet assembly utilisé par le traitement on loop
            Dim siAssemblyFullDefinition As String                              ' Partie réfénce complété
            Dim siAssemblyShortName As String                                   ' Partie identification de l'espace mémoire (sans la partie version)
            Dim osLDBDException As BaseException                                    ' Objet de gestion de message d'exception pour le comportement courant

            ' Obtention de la partie identifiante de l'assembly courant
            If args.Name.Split(CChar(",")).Length < 4 Then Return Nothing
            siAssemblyShortName = args.Name.Split(CChar(","))(0)
            ' Obtention de la partie de spécification de la version
            siAssemblyFullDefinition = args.Name.Split(CChar(","))(3)

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(Reflection.Assembly).ToString, MethodBase.GetCurrentMethod().ToString))
            Trace.Indent()
            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "args.Name", args.Name))

            ' Récupère la collection de chargement
            ocolBind = AppDomain.CurrentDomain.GetAssemblies()
            Try


                ' Recherche parmi les bibliothèques externes une correspondance avec celle recherchée
                For Each oiAss In ocolBind
                    ' Si une correspondance est trouvé, le paramétre le retourne.
                    If siAssemblyShortName = oiAss.FullName.Split(CChar(","))(0) Then
                        If siAssemblyFullDefinition = oiAss.FullName.Split(CChar(","))(3) Then
                            oiReturn = oiAss
                            Exit For
                        End If
                    End If
                Next

                If oiReturn IsNot Nothing Then
                    Trace.TraceInformation(String.Format("Returned value : {0}", oiReturn.FullName))
                Else
                    Trace.TraceWarning(String.Format("Returned value : {0}", "Nothing"))
                End If

                Trace.Unindent()

                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(Reflection.Assembly).ToString, MethodBase.GetCurrentMethod().ToString))

                Return oiReturn
            Catch ex As Exception
                osLDBDException = New BaseException("Une exception est survenue durant la résolution d'un assembly", ex)
                osLDBDException.ErrorNumber = -1

                Trace.TraceError("Error : " & osLDBDException.ToString)

                Trace.Unindent()

                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(Reflection.Assembly).ToString, MethodBase.GetCurrentMethod().ToString))
                Throw osLDBDException
            End Try
        End Function

#End Region
    End Class
End Namespace
