' Manages one HtmlPlayer67 form, created with the manager, which callers navigate to a path and
' then show, hide, close or dispose. Show passes the path to the form's Navigate before showing
' it. Hide hides the form, then points its browser at about:blank. Show, Hide and Close each wrap
' their work in BEGIN and END trace lines with indentation between them.
Imports Jalralor.Editions.Common.Traces
Imports System.Diagnostics

Namespace V1.Forms

    Public Class HtmlPlayerManager67
        Implements IDisposable

        ''' <summary>
        ''' The same form instance is reused across every Show and Hide call and is replaced only by
        ''' Nothing in Dispose.
        ''' </summary>
        Private pioHtmlPlayer As HtmlPlayer67 = New HtmlPlayer67()
        Private pioResources As ResourceManager

        ''' <summary>
        ''' Used as the base name under which the ResourceManager looks up resources in the assembly
        ''' given to the constructor.
        ''' </summary>
        Private Const _assemblyTypeName As String = "HtmlPlayer"

        Public Sub New(ByVal resourceAssembly As System.Reflection.Assembly)
            Me.pioResources = New ResourceManager(_assemblyTypeName, resourceAssembly)
        End Sub


        Public ReadOnly Property Form() As HtmlPlayer67
            Get
                Return Me.pioHtmlPlayer
            End Get
        End Property


        Public Sub Show(ByVal path As String)
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Trace.Indent()


            Trace.TraceInformation(String.Format("Parameter {0} : {1}", "path", path))

            Me.Form.Navigate(path)
            Me.Form.Show()
            Trace.Unindent()

            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

        Public Sub Hide()

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Trace.Indent()
            Me.Form.Hide()
            ' Loading a blank page after hiding unloads the previous content, so a later Show
            ' starts from a blank page before navigating to the new path.
            Me.Form.webBrowser.Navigate("about:blank")
            Trace.Unindent()

            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

        Public Sub Close()

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))

            Trace.Indent()
            ' Close leaves the reference in place, so Form still returns this instance afterwards.
            Me.Form.Close()
            Trace.Unindent()

            Trace.WriteLine(String.Format("END : {0} : {1}", Me.GetType.ToString, System.Reflection.MethodBase.GetCurrentMethod.ToString))
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

        ' IDisposable 
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Me.Form.webBrowser.Dispose()
                    Me.Form.Dispose()
                End If
                ' References are cleared even when disposing is False, and after this Form returns
                ' Nothing.
                Me.pioHtmlPlayer = Nothing
                Me.pioResources = Nothing
            End If
            ' Set outside the check, so any later call does nothing.
            Me.disposedValue = True
        End Sub

        ' Ce code a été ajouté par Visual Basic pour permettre à l'objet d'être supprimé correctement.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
