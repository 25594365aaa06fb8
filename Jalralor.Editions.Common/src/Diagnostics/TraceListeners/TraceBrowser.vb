Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms

Namespace Diagnostics.TraceListeners

    ''' <summary>
    ''' Extends the functionality of the standard .NET web browser (Internet Explorer wrapper)
    ''' to create a console window for the display of debugging, tracing, logging, and other
    ''' diagnostic-type messages.
    ''' </summary>
    Partial Public Class TraceBrowser : Inherits System.Windows.Forms.WebBrowser

        ''' <summary>
        ''' Different types of messages which can be appended to the trace browser document.
        ''' </summary>
        ''' <remarks>
        ''' Critical severity messages have a distinct style because they frequently
        ''' provide fatal or highly-pertinent information (such as errors).
        '''  </remarks>
        Public Enum MessageType
            ''' <summary>
            ''' Members are written as the row's CSS class (messageType.ToString). Renaming one
            ''' needs a matching tr.&lt;Name&gt; rule in DefaultEmptyDocument to keep its colour.
            ''' </summary>
            WriteLine
            Write
            Critical
            ErrorMessage
            Warning
            Information
            Verbose
        End Enum

#Region " Web Browser Document Cells "

        ''' <summary>
        ''' Trace messages are presented in HTML as a table; each span type is a cell class of a row.
        ''' </summary>
        Protected Enum SpanType
            ''' <summary>
            ''' Member names become the cell's CSS class, and IsSpan finds cells by that name. A
            ''' rename must be matched in the stylesheet.
            ''' </summary>
            Dingbat
            LineNumber
            DateTime
            Source
            ThreadId
            MessageType
            MessageText
            Callstack
            StackContents
        End Enum

#End Region

#Region " Web Browser Document "

        ''' <summary>
        ''' The default content to load into the browser's document, which includes a lot of
        ''' default CSS styles to control the appearance of specific element classes of
        ''' the message table.
        ''' </summary>
        Protected ReadOnly Property DefaultEmptyDocument() As String
            Get
                ' Only the LineNumber, DateTime and MessageText cells are visible. Dingbat,
                ' Source, ThreadId, MessageType and CallStack are hidden by style. Rows are added
                ' later to the empty table.
                Dim nl As String = Environment.NewLine
                Dim result As String = _
                 "<!DOCTYPE HTML PUBLIC '-//W3C//DTD HTML 4.0 Transitional//EN'>" & nl & _
                 "<html>" & nl & _
                 "<head>" & nl & _
                 "<title>Trace</title>" & nl & _
                 "<style>" & nl & _
                 "body, table            { background-color: white; font-family: Verdana; font-size: 8pt; }" & nl & _
                 "tr             { margin-bottom: 3pt; }" & nl & _
                 "tr.Critical    { color: crimson; font-weight: bolder; }" & nl & _
                 "tr.ErrorMessage       { color: firebrick; }" & nl & _
                 "tr.Warning     { color: purple; }" & nl & _
                 "tr.Information { color: blue; }" & nl & _
                 "tr.Write       { color: green; }" & nl & _
                 "tr.WriteLine   { color: green; }" & nl & _
                 "tr.Verbose     { color: dimgray; }" & nl & _
                 "td             { padding-right: 10px; }" & nl & _
                 "td.Dingbat     { display: none; }" & nl & _
                 "td.DateTime    { width: height: auto ;}" & nl & _
                 "td.Source      { display: none;   height: auto; }" & nl & _
                 "td.LineNumber      {  height: auto; }" & nl & _
                 "td.ThreadId    { display: none;   height: auto; text-align: center; }" & nl & _
                 "td.MessageType { display: none;   height: auto; text-align: left; }" & nl & _
                 "td.MessageText { display: inline;  }" & nl & _
                 "tr.Critical td.MessageText { font-weight: bold; }" & nl & _
                 "td.CallStack { display: none;  }" & nl & _
                 "</style>" & nl & _
                 "</head>" & nl & _
                 "<body>" & nl & _
                 "<table></table>" & nl & _
                 "</body>" & nl & _
                 "</html>" & nl
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Parameter delegate type of the pioAppendMessage and pioAppendText variables
        ''' </summary>
        ''' <remarks>
        ''' This delegate used to invoke AppendText and AppendMessage method
        ''' </remarks>
        Private Delegate Sub Appender(ByVal messageType As MessageType, ByVal message As String, ByVal dateTime As DateTime, ByVal source As String, ByVal threadId As String, ByVal callstack As String)

        ''' <summary>
        ''' Used to indicate once we have settled down to a ready state.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Initialized() As Boolean
            Get
                ' WebBrowserReadyState runs from 0 to 4, and only Complete (4) has that bit set,
                ' so the And acts as an equality test. Init must also have reached its last step.
                Return ((Me.ReadyState And WebBrowserReadyState.Complete) <> 0) And Me.internalInitComplete
            End Get
        End Property
        Private internalInitComplete As Boolean = False


#End Region

#Region " Trace Message Formatting "

#Region " Formatting Variables "

        ''' <summary>
        ''' Index 00 is argument 0. Example output: 14:03:07.042.
        ''' </summary>
        Protected pisDateTimeFormat As String = "{00:HH:mm:ss.fff}"
        Public Property DateTimeFormat() As String
            Get
                Return Me.pisDateTimeFormat
            End Get
            Set(ByVal value As String)
                Me.pisDateTimeFormat = value
            End Set
        End Property

        Protected pisSourceFormat As String = "{0}"
        Public Property SourceFormat() As String
            Get
                Return Me.pisSourceFormat
            End Get
            Set(ByVal value As String)
                Me.pisSourceFormat = value
            End Set
        End Property

        Protected pisThreadIdFormat As String = "{0}"
        Public Property ThreadIdFormat() As String
            Get
                Return Me.pisThreadIdFormat
            End Get
            Set(ByVal value As String)
                Me.pisThreadIdFormat = value
            End Set
        End Property

        Protected pisMessageTypeFormat As String = "{0}"
        Public Property MessageTypeFormat() As String
            Get
                Return Me.pisMessageTypeFormat
            End Get
            Set(ByVal value As String)
                Me.pisMessageTypeFormat = value
            End Set
        End Property

        Protected pisStackContentsFormat As String = "{0}"
        Public Property StackContentsFormat() As String
            Get
                Return Me.pisStackContentsFormat
            End Get
            Set(ByVal value As String)
                Me.pisStackContentsFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Pads to six digits: 42 → "000042". Numbers past 999999 print in full.
        ''' </summary>
        Protected pisLineNumberFormat As String = "{0:000000}"
        Public Property LineNumberFormat() As String
            Get
                Return Me.pisLineNumberFormat
            End Get
            Set(ByVal value As String)
                Me.pisLineNumberFormat = value
            End Set
        End Property

        Protected pisDingbatText As String = "+"
        Public Property DingbatText() As String
            Get
                Return Me.pisDingbatText
            End Get
            Set(ByVal value As String)
                Me.pisDingbatText = value
            End Set
        End Property

        Protected pisCallstackText As String = "Callstack"
        Public Property CallstackText() As String
            Get
                Return Me.pisCallstackText
            End Get
            Set(ByVal value As String)
                Me.pisCallstackText = value
            End Set
        End Property

#End Region

#End Region

        Protected pisEmptyDocument As String = DefaultEmptyDocument
        Public Property EmptyDocument() As String
            Get
                Return Me.pisEmptyDocument
            End Get
            Set(ByVal value As String)
                Me.pisEmptyDocument = value
            End Set
        End Property

        Protected pisBodyInnerHtml As String = ""
        Public Property BodyInnerHtml() As String
            Get
                Return pisBodyInnerHtml
            End Get
            Set(ByVal value As String)
                pisBodyInnerHtml = value
            End Set
        End Property

#Region " Initialization Methods "

        Public Sub Init()
            ' Runs on the UI thread and blocks until the document has loaded. DoEvents pumps
            ' messages meanwhile, so other UI handlers can run re-entrantly. Any exception is
            ' swallowed, leaving Initialized False, so later messages are dropped.
            If [Initialized] Then Return
            Try
                Me.AllowNavigation = True
                ' Navigating to about:blank first gives a Document object to write into.
                Me.Navigate("about:blank")
                Me.Document.Write([String].Empty)
                ' DocumentText loads asynchronously; the loop below waits until it is complete.
                Me.DocumentText = DefaultEmptyDocument
                Application.DoEvents()
                Thread.Sleep(100)
                While ReadyState <> WebBrowserReadyState.Complete _
                  Or IsBusy
                    Thread.Sleep(100)
                    Application.DoEvents()
                End While
                ' Navigation is blocked once the log page is loaded, so nothing can replace it.
                Me.AllowNavigation = False

                ' Why we're doing this seemingly redundant thing with pioAppendMessage
                ' and pioAppendText, is because of a bug (in this compiler?) whereby
                ' the class variables that are initialized inline in the class declaration
                ' are not actually initialized at the correct time. This is a temporary
                ' solution to that problem.
                pioAppendMessage = New Appender(AddressOf AppendMessage)
                pioAppendText = New Appender(AddressOf AppendText)

                ' Set last, so Initialized stays False if any step above throws.
                internalInitComplete = True
            Catch ex As Exception
            End Try
        End Sub

        Private Sub TraceBrowser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles Me.DocumentCompleted

        End Sub

        Private Sub TraceBrowser_ProgressChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserProgressChangedEventArgs) Handles Me.ProgressChanged

        End Sub

#End Region

#Region " Methods "

#Region " SetText / AppendMessage / AppendText "

        ''' <summary>
        ''' Overwrite whatever is inside the HTML (or other) document with the html provided as a parameter.
        ''' </summary>
        ''' <param name="html">Whatever you are replacing the current document with.</param>
        Public Sub SetDocumentText(ByVal html As String)
            ' Init must have completed, otherwise the wait loop below does not end. Errors are
            ' shown in a message box, not rethrown.
            Try
                Me.SuspendLayout()
                Me.Document.OpenNew(True)			   ' Need to do this to clear the location after navigate.
                Me.Document.Write(html)
                Me.ResumeLayout()
                While Not Me.Initialized
                    Application.DoEvents()
                    Thread.Sleep(20)
                End While
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Sub

        Private pioAppendMessage As Appender
        ''' <summary>
        ''' Append a message as a new row at the bottom of the message table.
        ''' </summary>
        ''' <param name="messageType">The type of message to append.</param>
        ''' <param name="message">The message.</param>
        ''' <param name="dateTime">The date and time for when the message occurred.</param>
        ''' <param name="source">The source of the message.</param>
        ''' <param name="threadId">The thread ID (or name) for the message.</param>
        ''' <param name="callstack">The call stack at the time the message was created.</param>
        ''' <remarks></remarks>
        Public Sub AppendMessage(ByVal messageType As MessageType, ByVal message As String, ByVal dateTime As DateTime, ByVal source As String, ByVal threadId As String, ByVal callstack As String)

            If Me.InvokeRequired Then
                ' Invoke is synchronous: the tracing thread waits until the UI thread has added
                ' the row. This is how a busy or frozen browser holds up the application.
                If pioAppendMessage Is Nothing Then Exit Sub
                Me.Invoke(pioAppendMessage, _
                 New Object() {messageType, message, dateTime, _
                  source, threadId, callstack})
                Exit Sub
            End If

            ' Without a browser engine (Mono) there is no Document: the row is kept as HTML text,
            ' which GetHtml returns inside the empty document's table.
            If Me.Document Is Nothing Then
                pinLineNumber += 1
                pioRowsHtml.Append("<tr class=""" & messageType.ToString() & """>")
                If Me.LineNumberFormat.Length > 0 Then pioRowsHtml.Append(TextSpan(SpanType.LineNumber, String.Format(Me.LineNumberFormat, pinLineNumber)))
                If Me.DateTimeFormat.Length > 0 Then pioRowsHtml.Append(TextSpan(SpanType.DateTime, String.Format(Me.DateTimeFormat, dateTime.ToLocalTime)))
                pioRowsHtml.Append(TextSpan(SpanType.Source, String.Format(Me.SourceFormat, source)))
                If Me.ThreadIdFormat.Length > 0 Then pioRowsHtml.Append(TextSpan(SpanType.ThreadId, String.Format(Me.ThreadIdFormat, threadId)))
                If Me.MessageTypeFormat.Length > 0 Then pioRowsHtml.Append(TextSpan(SpanType.MessageType, String.Format(Me.MessageTypeFormat, messageType)))
                pioRowsHtml.Append(TextSpan(SpanType.MessageText, message)).AppendLine("</tr>")
                Exit Sub
            End If

            ' Messages arriving before Init completes are discarded, not queued.
            If Not Me.Initialized Then Exit Sub

            ' Line numbers start at 1 and count rows added by this instance.
            pinLineNumber += 1
            Dim row As HtmlElement = Me.Document.CreateElement("TR")
            row.SetAttribute("className", messageType.ToString())

            ' An empty format string leaves that cell out. Source and MessageText cells are always
            ' added. TraceEventCache.DateTime is UTC, hence ToLocalTime.
            If Me.LineNumberFormat.Length > 0 Then InsertSpan(row, SpanType.LineNumber, String.Format(Me.LineNumberFormat, pinLineNumber))
            If Me.DateTimeFormat.Length > 0 Then InsertSpan(row, SpanType.DateTime, String.Format(Me.DateTimeFormat, dateTime.ToLocalTime))
            InsertSpan(row, SpanType.Source, String.Format(Me.SourceFormat, source))
            If Me.ThreadIdFormat.Length > 0 Then InsertSpan(row, SpanType.ThreadId, String.Format(Me.ThreadIdFormat, threadId))
            If Me.MessageTypeFormat.Length > 0 Then InsertSpan(row, SpanType.MessageType, String.Format(Me.MessageTypeFormat, messageType))
            InsertSpan(row, SpanType.MessageText, message)

            ' Rows go into the first TABLE directly under the body.
            GetTableBody.AppendChild(row)
        End Sub

        Private pioAppendText As Appender
        ''' <summary>
        ''' Must be done on the most recent message div. Just appends 
        ''' text to the most recent message span.
        ''' </summary>
        ''' <param name="messageType"></param>
        ''' <param name="message"></param>
        ''' <param name="dateTime"></param>
        ''' <param name="source"></param>
        ''' <param name="threadId"></param>
        ''' <param name="callstack"></param>
        ''' <remarks></remarks>
        Public Sub AppendText(ByVal messageType As MessageType, ByVal message As String, ByVal dateTime As DateTime, ByVal source As String, ByVal threadId As String, ByVal callstack As String)

            If Me.InvokeRequired Then
                ' Same synchronous marshalling to the UI thread as AppendMessage.
                Me.Invoke(pioAppendText, _
                 New Object() {messageType, message, dateTime, _
                  source, threadId, callstack})
                Exit Sub
            End If

            If Me.Document Is Nothing Then AppendMessage(messageType, message, dateTime, source, threadId, callstack) : Exit Sub
            If Not Me.Initialized Then Exit Sub

            Dim sameType As Boolean = False
            Dim lastRow As HtmlElement = Nothing

            ' Text is only added to an existing row when the table's last row is of class
            ' WriteLine from the same thread, or one with no thread cell. Otherwise a new row is
            ' added.
            Dim table As HtmlElement = GetTableBody()
            If table IsNot Nothing AndAlso 0 < table.Children.Count AndAlso _
              table.Children(table.Children.Count - 1).TagName = "TR" Then
                lastRow = table.Children(table.Children.Count - 1)
                sameType = _
                  lastRow.GetAttribute("className") = MessageType.WriteLine.ToString _
                  And _
                  (Me.GetMessageSpan(lastRow, SpanType.ThreadId) Is Nothing _
                  OrElse Me.GetMessageSpan(lastRow, SpanType.ThreadId).InnerText = threadId)
            End If

            If sameType Then
                Me.SuspendLayout()
                ' Appending WRITE and WRITELINE messages is the one exception where we
                ' actually use the InnerText property to append text to an already existing
                ' span.
                Dim parentSpan As HtmlElement
                parentSpan = Me.GetMessageSpan(lastRow, SpanType.MessageText)
                ' InnerText keeps the text literal; markup in message is not parsed.
                parentSpan.InnerText &= message
                lastRow.ScrollIntoView(False)
                Me.ResumeLayout()
            Else
                ' If we cannot append text, then just append the regular message.
                AppendMessage(messageType, message, dateTime, source, threadId, callstack)
            End If

        End Sub

#End Region

#Region " Extension Methods "

        Private Function GetTableBody() As HtmlElement
            ' Loop through the elements under Body looking for the first TABLE element.
            Dim eachDiv As HtmlElement = Nothing
            ' Only direct children of the body are searched; a nested table is not found.
            For Each eachDiv In Me.Document.Body.Children
                If eachDiv.TagName = "TABLE" Then Return eachDiv
            Next eachDiv
            Return Nothing
        End Function

        Protected Function GetMessageSpan(ByVal div As HtmlElement, ByVal spanType As SpanType) As HtmlElement
            ' div.All covers every descendant. The first matching cell wins.
            For Each eachSpan As HtmlElement In div.All
                If IsSpan(eachSpan, spanType) Then Return eachSpan
            Next eachSpan
            Return Nothing
        End Function

        Protected Function IsSpan(ByVal span As HtmlElement, ByVal spanType As SpanType) As Boolean
            Dim elementClass As String = span.GetAttribute("className")
            ' Prefix match: a class such as "MessageTextWide" also counts as MessageText.
            Return span.TagName = "TD" AndAlso elementClass.StartsWith(spanType.ToString)
        End Function

        ''' <summary>
        ''' Loads the html from the document into a String and returns it.
        ''' </summary>
        ''' <returns>The Html as a string. Returns an empty string if cannot get Html.</returns>
        Public Function GetHtml() As String
            ' Returns the first HTML element's outer markup, or "" when the document has none.
            If Me.Document Is Nothing Then Return DefaultEmptyDocument.Replace("<table></table>", "<table>" & pioRowsHtml.ToString() & "</table>")
            If Me.Document.GetElementsByTagName("HTML").Count = 0 Then Return ""
            Return Me.Document.GetElementsByTagName("HTML")(0).OuterHtml
        End Function

        ''' <summary>
        ''' Adds a table cell ( <TD> </TD> -- with class set to spanType) element to
        ''' the specified parentElement (usually a row) in the document.
        ''' </summary>
        ''' <param name="parentElement">The parent element into which to insert the new span.</param>
        ''' <param name="spanType">The type of span (class name will be set to spanType.ToString()-- ie. the name of the Enum element).</param>
        ''' <param name="value">The inner text value to set for the span.</param>
        ''' <returns>The newly created span.</returns>
        Protected Function InsertSpan(ByVal parentElement As HtmlElement, ByVal spanType As SpanType, ByVal value As Object) As HtmlElement
            If value Is Nothing Then value = ""
            Dim span As HtmlElement = Me.Document.CreateElement("TD")
            span.SetAttribute("className", spanType.ToString())
            ' Leading whitespace becomes left padding of half an em per character, and the text is
            ' stored trimmed. For example, 8 spaces → 4em and 3 spaces → 1.5em.
            Dim spaceCount As Integer = value.ToString().Length - value.ToString().TrimStart().Length
            If spaceCount > 0 Then _
            span.Style = "padding-left:" & (spaceCount / 2.0).ToString(System.Globalization.CultureInfo.InvariantCulture) & "em"
            ' InnerText stores the value as text, so HTML in a message is shown literally.
            span.InnerText = value.ToString().TrimStart()
            parentElement.AppendChild(span)
            Return span
        End Function

        ''' <summary>
        ''' InsertSpan's cell as HTML text, for the rows kept while there is no Document.
        ''' </summary>
        Private Function TextSpan(ByVal spanType As SpanType, ByVal value As String) As String
            Return "<td class=""" & spanType.ToString() & """>" & System.Net.WebUtility.HtmlEncode(If(value, "").TrimStart()) & "</td>"
        End Function

#End Region

#End Region

#Region " Protected Variables "

        ''' <summary>
        ''' Number of the last appended line.
        ''' </summary>
        Protected pinLineNumber As Integer = 0
        ''' <summary>
        ''' Rows appended while there is no Document (no browser engine).
        ''' </summary>
        Private pioRowsHtml As New System.Text.StringBuilder()

#End Region

    End Class

End Namespace
