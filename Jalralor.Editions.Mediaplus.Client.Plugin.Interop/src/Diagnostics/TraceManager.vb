' Sets up process-wide tracing from a bit-flag state passed to the constructor, and removes it
' again on Dispose. When tracing is enabled, the constructor clears Trace.Listeners and installs
' an HTML listener, then a file listener. It can also show a TraceResult form whose two buttons
' display the collected HTML or copy it to the clipboard. The instance owns the listeners, the
' form and its event handlers, and Dispose releases them and unregisters the listeners from the
' shared Trace.Listeners collection. GetHtml returns the collected HTML, or an empty string when
' tracing was never enabled.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Jalralor.Editions.Common.Diagnostics.TraceListeners

Namespace Diagnostics

    <Serializable()> _
    Friend Class TraceManager
        Implements IDisposable

        ''' <summary>
        ''' Each member is a separate bit, so values combine with Or; for example, 5 means
        ''' EnableTrace plus ShowTraceBrowser.
        ''' </summary>
        <XmlType("Diagnostics_TraceManager_EnuState")> _
        Public Enum enuState
            None
            EnableTrace = 1 << 0
            EnableDebug = 1 << 1
            ShowTraceBrowser = 1 << 2
        End Enum

        ''' <summary>
        ''' Holds the enuState bits as a plain Integer, so State accepts any combination, including
        ''' bits the enum does not name.
        ''' </summary>
        Private pinState As Integer
        Private pioHtmlTraceListener As HtmlTraceListener
        Private pioTraceResult As TraceResult
        Private pioFileTraceListener As TextWriterTraceListener = Nothing

        ''' <summary>
        ''' The log file goes to the user's Personal folder, and FileMode.Create truncates the log
        ''' from any earlier run. If opening the file fails, the exception is discarded and
        ''' pioFileTraceListener stays Nothing, which Dispose checks before removing it.
        ''' </summary>
        Private Sub InitFileTraceListener()

            Dim lstrFileName As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "LogJalralor.txt")

            Try
                Dim loFileStream As New FileStream(lstrFileName, FileMode.Create)

                pioFileTraceListener = New TextWriterTraceListener(loFileStream)
                Trace.Listeners.Add(pioFileTraceListener)
            Catch LoEx As Exception

            End Try

        End Sub

        Public Property State() As Integer
            Get
                Return pinState
            End Get
            Set(ByVal Value As Integer)
                pinState = Value
            End Set
        End Property

        ''' <summary>
        ''' Sets bits without clearing others; adding a flag that is already present leaves State
        ''' unchanged.
        ''' </summary>
        Public Sub AddState(ByVal value As enuState)
            State = State Or value
        End Sub

        ''' <summary>
        ''' With a combined mask this is True when any one of its bits is set, not only when all
        ''' are; IsState(None) is always False.
        ''' </summary>
        Public Function IsState(ByVal value As enuState) As Boolean
            Return ((State And value) <> 0)
        End Function

        Public Function GetHtml() As String
            ' HtmlTraceListener is only created when EnableTrace is set, so without that flag
            ' callers get an empty string.
            If HtmlTraceListener IsNot Nothing Then
                Return HtmlTraceListener.TraceBrowser.GetHtml()
            Else
                Return ""
            End If
        End Function

        Private Property HtmlTraceListener() As HtmlTraceListener
            Get
                Return pioHtmlTraceListener
            End Get
            Set(ByVal value As HtmlTraceListener)
                pioHtmlTraceListener = value
            End Set
        End Property

        Private Property TraceResult() As TraceResult
            Get
                Return pioTraceResult
            End Get
            Set(ByVal value As TraceResult)
                pioTraceResult = value
            End Set
        End Property

        ''' <summary>
        ''' Example: state 5 creates the form, shows it and builds the listener on the form's
        ''' browser; state 1 creates a listener without a form; state 4 alone does nothing, because
        ''' ShowTraceBrowser is only checked inside EnableTrace. The constructor does not read
        ''' EnableDebug.
        ''' </summary>
        Public Sub New(ByVal state As Integer)
            Me.State = state
            If IsState(enuState.EnableTrace) Then
                If IsState(enuState.ShowTraceBrowser) Then
                    Me.TraceResult = New TraceResult
                    Me.TraceResult.TraceBrowser.Init()
                    Me.HtmlTraceListener = New HtmlTraceListener(Me.TraceResult.TraceBrowser)
                    AddHandler pioTraceResult.cmdShow.Click, AddressOf Me.cmdShowLog_Click
                    AddHandler pioTraceResult.cmdClipboard.Click, AddressOf cmdClipboard_Click

                    Me.TraceResult.Show()
                Else
                    Me.HtmlTraceListener = New HtmlTraceListener
                End If

                ' Clearing first drops whatever listeners were registered before, so trace output
                ' goes only to the listeners added here; the file listener is added afterwards so
                ' that this Clear does not remove it.
                Trace.Listeners.Clear()
                Trace.Listeners.Add(Me.HtmlTraceListener)

                InitFileTraceListener()
            End If
        End Sub

        ''' <summary>
        ''' Re-renders the listener's current HTML into the form's browser, so the view includes
        ''' trace output written since it was last refreshed.
        ''' </summary>
        Private Sub cmdShowLog_Click(ByVal sender As Object, ByVal e As EventArgs)
            Me.TraceResult.TraceBrowser.SetDocumentText(Me.HtmlTraceListener.TraceBrowser.GetHtml())
        End Sub

        Private Sub cmdClipboard_Click(ByVal sender As Object, ByVal e As EventArgs)
            Clipboard.Clear()
            Clipboard.SetText(Me.HtmlTraceListener.TraceBrowser.GetHtml, TextDataFormat.UnicodeText)
        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Guards against repeated calls; the flag is set even when disposing is False.
            If Not Me.disposedValue Then
                If disposing Then
                    If Me.TraceResult IsNot Nothing Then
                        Me.TraceResult.Hide()
                        RemoveHandler pioTraceResult.cmdShow.Click, AddressOf Me.cmdShowLog_Click
                        RemoveHandler pioTraceResult.cmdClipboard.Click, AddressOf cmdClipboard_Click
                    End If

                    ' Each listener is removed from the shared Trace.Listeners collection before
                    ' it is disposed, so later Trace calls elsewhere do not reach a disposed
                    ' listener.
                    If Me.pioFileTraceListener IsNot Nothing Then
                        Trace.Listeners.Remove(Me.pioFileTraceListener)
                        Me.pioFileTraceListener.Dispose()
                    End If

                    If Me.HtmlTraceListener IsNot Nothing Then
                        Trace.Listeners.Remove(Me.HtmlTraceListener)
                        Me.HtmlTraceListener.Dispose()
                    End If

                    ' The form is closed and disposed last, after the HTML listener that was built
                    ' on its browser has been removed.
                    If Me.TraceResult IsNot Nothing Then
                        Me.TraceResult.Close()
                        Me.TraceResult.Dispose()
                    End If

                End If

                Me.HtmlTraceListener = Nothing
                Me.TraceResult = Nothing
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
