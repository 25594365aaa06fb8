Imports System.Diagnostics
Imports System.Threading

Namespace Diagnostics.TraceListeners

	''' <summary>
	''' Writes Trace and Debug messages (using System.Debug/Trace) to an HTML data stream.
	''' </summary>
	''' <remarks>
	''' The HTML data stream is constantly appended to, in much the same way an asynchronous logging mechanism might append to a file.
	''' The output displayed in a browser may be paused or frozen, which effectively either holds up the application or buffers
	''' the HTML data stream.
	''' </remarks>
	Public Class HtmlTraceListener : Inherits TraceListener

		''' <summary>
		''' Write (no line end) goes through AppendText, which adds a new row when it cannot extend
		''' the previous one. Unlike WriteLine, no indentation prefix is added.
		''' </summary>
		Public Overrides Sub Write(ByVal message As String)

			Dim eventCache As New TraceEventCache

			pioTraceBrowser.AppendText( _
			 Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.Write, _
			 message, eventCache.DateTime, Application.ProductName, _
			 eventCache.ThreadId, eventCache.Callstack)

		End Sub

		''' <summary>
		''' o must not be Nothing, because ToString is called on it directly. The row is tagged
		''' WriteLine, not Write.
		''' </summary>
		Public Overrides Sub Write(ByVal o As Object)

			Dim eventCache As New TraceEventCache

			Me.TraceBrowser.AppendText( _
			 Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.WriteLine, _
			 o.ToString, eventCache.DateTime, Application.ProductName, _
			 eventCache.ThreadId, eventCache.Callstack)

		End Sub

		Public Overrides Sub WriteLine(ByVal message As String)

            'Indentation
            message = New String(Chr(32), Trace.IndentLevel * Trace.IndentSize) & message

            Dim eventCache As New TraceEventCache()

            Me.TraceBrowser.AppendMessage( _
             Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.WriteLine, _
             message, eventCache.DateTime, Application.ProductName, _
             eventCache.ThreadId, eventCache.Callstack)

		End Sub

		Public Overrides Sub WriteLine(ByVal o As Object)

            Dim eventCache As New TraceEventCache()
            Dim message As String = New String(Chr(32), Trace.IndentLevel * Trace.IndentSize) & o.ToString

            Me.TraceBrowser.AppendMessage( _
             Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.WriteLine, _
             message, eventCache.DateTime, Application.ProductName, _
             eventCache.ThreadId, eventCache.Callstack)

		End Sub

		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer)

			MyBase.TraceEvent(eventCache, source, eventType, id)

		End Sub

		''' <summary>
		''' Unlike Write/WriteLine, the row's source is the event source rather than
		''' Application.ProductName. eventCache must not be Nothing.
		''' </summary>
		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal message As String)
            'Indentation
            message = New String(Chr(32), Trace.IndentLevel * Trace.IndentSize) & message
            Me.TraceBrowser.AppendMessage( _
             EventTypeToMessageType(eventType), _
             message, eventCache.DateTime, source, _
             eventCache.ThreadId, eventCache.Callstack)
		End Sub

		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal format As String, ByVal ParamArray args() As Object)

			Dim message As String = ""
            ' A format string whose placeholders do not match args throws FormatException here.
            message = String.Format(format, args)
            'Indentation
            message = New String(Chr(32), Trace.IndentLevel * Trace.IndentSize) & message
            TraceEvent(eventCache, source, eventType, id, message)

        End Sub

		Public Overrides Sub TraceData(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal data As Object)

			MyBase.TraceData(eventCache, source, eventType, id, data)

		End Sub

		Public Overrides Sub TraceData(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As System.Diagnostics.TraceEventType, ByVal id As Integer, ByVal ParamArray data() As Object)

			MyBase.TraceData(eventCache, source, eventType, id, data)

		End Sub

		Public Overrides Sub TraceTransfer(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal id As Integer, ByVal message As String, ByVal relatedActivityId As System.Guid)

			MyBase.TraceTransfer(eventCache, source, id, message, relatedActivityId)

		End Sub

		''' <summary>
		''' Creates a new instance of the HtmlTraceListener object using the default TraceBrowser.
		''' </summary>
		''' <param name="initializeData"></param>
		''' <remarks></remarks>
		Public Sub New(ByVal initializeData As String)
			' The WebBrowser control needs a single-threaded apartment. This must happen before
			' the TraceBrowser is created on the next line.
			Try
				Thread.CurrentThread.SetApartmentState(ApartmentState.STA)
			Catch ex As ThreadStateException
				' Mono refuses the call on a running thread; its WebBrowser needs no apartment.
			End Try
			pioTraceBrowser = New TraceBrowser
			pioTraceBrowser.Init()
		End Sub

		''' <summary>
		''' Creates a new instance of the HtmlTraceListener object using the default TraceBrowser.
		''' </summary>
		''' <remarks></remarks>
		Public Sub New()
			' initializeData is not used. The String constructor lets the listener be declared in
			' a configuration file, which passes its initializeData attribute here.
			Me.New("")
		End Sub

		''' <summary>
		''' Creates a new instance of the HtmlTraceListener object using the supplied TraceBrowser.
		''' </summary>
		''' <param name="traceBrowser">An existing TraceBrowser object.</param>
		''' <remarks>
		''' As this method uses a pre-existing TraceBrowser, the InitializeComponent and various other
		''' TraceBrowser initialization routines do not have time to complete prior to HtmlTraceListener
		''' sending data to the TraceBrowser, so we must wait for TraceBrowser to complete its initialization.
		''' </remarks>
		Public Sub New(ByRef traceBrowser As TraceBrowser)
			pioTraceBrowser = traceBrowser
			' Init returns at once if the supplied browser is already initialized.
			pioTraceBrowser.Init()
		End Sub

		''' <summary>
		''' Event types without a case, such as Start, Stop or Transfer, return the default value
		''' WriteLine (0).
		''' </summary>
		Protected Function EventTypeToMessageType(ByVal traceEventType As System.Diagnostics.TraceEventType) As TraceBrowser.MessageType
            Dim smessageType As TraceBrowser.MessageType

            Select Case traceEventType
				Case TraceEventType.Critical
					Return Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.Critical
				Case TraceEventType.Error
					Return Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.ErrorMessage
				Case TraceEventType.Warning
					Return Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.Warning
				Case TraceEventType.Information
					Return Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.Information
				Case TraceEventType.Verbose
					Return Jalralor.Editions.Common.Diagnostics.TraceListeners.TraceBrowser.MessageType.Verbose
				Case Else
					Return smessageType
			End Select

		End Function

		Private pioTraceBrowser As TraceBrowser
		Private disposedValue As Boolean = False		' To detect redundant calls

		' IDisposable
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			' The browser is disposed only on an explicit Dispose, but the reference is cleared
			' either way. After that, TraceBrowser returns Nothing.
			If Not Me.disposedValue Then
				If disposing Then
					Me.TraceBrowser.Dispose()
				End If
				Me.pioTraceBrowser = Nothing
			End If
			Me.disposedValue = True
			MyBase.Dispose(disposing)
		End Sub

		Public ReadOnly Property TraceBrowser() As TraceBrowser
			Get
				Return Me.pioTraceBrowser
			End Get
		End Property


	End Class

End Namespace
