' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
' The Word application: its documents, windows, options and user information, all kept in memory.
' While it is open a process named WINWORD runs (OfficeCore's StandInProcess); Quit ends it, after
' which every call fails as a call to a closed Word does.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    ''' <summary>
    ''' _Application gives its Documents, Options and Windows collections a reference back to
    ''' itself, so their members can call CheckAlive before they answer. Windows keeps no list of
    ''' its own and reads everything through Documents. Documents tracks the active document, and
    ''' ActiveDocument and ActiveWindow resolve to it.
    ''' </summary>
    Public Class _Application

        Private ReadOnly _process As StandInProcess
        Private _quit As Boolean
        Private _visible As Boolean
        Private ReadOnly _documents As Documents
        Private ReadOnly _options As Options
        Private ReadOnly _windows As Windows

        Public Sub New()
            _process = StandInProcess.Start("WINWORD")
            _documents = New Documents(Me)
            _options = New Options(Me)
            _windows = New Windows(Me)
            UserName = Environment.UserName
            UserInitials = If(UserName.Length > 0, UserName.Substring(0, 1).ToUpper(), "")
        End Sub

        ''' <summary>Fails as a call to a Word that has quit, or whose process was ended, does.</summary>
        Friend Sub CheckAlive()
            If _quit OrElse _process.Process.HasExited Then
                Throw New COMException("The RPC server is unavailable.", &H800706BA)
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                CheckAlive()
                Return "Microsoft Word"
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                CheckAlive()
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                CheckAlive()
                _visible = value
            End Set
        End Property

        Public Property ScreenUpdating As Boolean = True
        Public Property UserName As String
        Public Property UserInitials As String
        Public Property UserAddress As String = ""
        Public Property PrintPreview As Boolean
        Public ReadOnly Property MailingLabel As New MailingLabel

        ''' <summary>The folder the Open dialog starts in.</summary>
        Friend Property FileOpenDirectory As String = ""

        Public ReadOnly Property Documents As Documents
            Get
                CheckAlive()
                Return _documents
            End Get
        End Property

        Public ReadOnly Property Options As Options
            Get
                CheckAlive()
                Return _options
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                CheckAlive()
                Return _windows
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As Document
            Get
                CheckAlive()
                If _documents.Active Is Nothing Then Throw New COMException("This command is not available because no document is open.", &H800A1098)
                Return _documents.Active
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        Public Sub ChangeFileOpenDirectory(ByVal Path As String)
            CheckAlive()
            If Not IO.Directory.Exists(Path) Then Throw New COMException("This is not a valid folder.", &H800A1066)
            FileOpenDirectory = Path
        End Sub

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            CheckAlive()
            For Each doc As Document In New List(Of Document)(_documents.All)
                doc.Close(SaveChanges)
            Next
            _quit = True
            _process.Stop()
        End Sub

    End Class

    Public Class Application
        Inherits _Application
    End Class

    <ProgId("Word.Application")>
    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class MailingLabel
        Public Property DefaultLabelName As String = "30 Per Page"
    End Class

    Public Class Options

        Private ReadOnly _app As _Application
        Private ReadOnly _paths As New Dictionary(Of WdDefaultFilePath, String)

        Friend Sub New(ByVal app As _Application)
            _app = app
            _paths(WdDefaultFilePath.wdDocumentsPath) = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End Sub

        ''' <summary>Minutes between AutoRecover saves; 0 turns AutoRecover off.</summary>
        Public Property SaveInterval As Integer = 10

        Public Property DefaultFilePath(ByVal Path As WdDefaultFilePath) As String
            Get
                Dim value As String = Nothing
                ' Every path except the documents folder set in the constructor gives "" here
                ' until it is assigned, unlike Word, which reports its configured folder for the
                ' other WdDefaultFilePath values.
                Return If(_paths.TryGetValue(Path, value), value, "")
            End Get
            Set(ByVal value As String)
                _paths(Path) = value
            End Set
        End Property

    End Class

    ''' <summary>The windows of the open documents, one each.</summary>
    Public Class Windows
        Implements IEnumerable

        Private ReadOnly _app As _Application

        Friend Sub New(ByVal app As _Application)
            _app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _app.Documents.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Window
            Get
                Return _app.Documents(Index).ActiveWindow
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Window)
            For Each doc As Document In _app.Documents
                list.Add(doc.ActiveWindow)
            Next
            Return list.GetEnumerator()
        End Function

    End Class

    Public Class Window

        Private ReadOnly _document As Document

        Friend Sub New(ByVal document As Document)
            _document = document
            View = New View(document)
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property View As View
        Public Property WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
        Public Property DisplayScreenTips As Boolean = True
        Public Property Visible As Boolean = True

        Public Sub Activate()
            _document.Activate()
        End Sub

    End Class

    ''' <summary>How a window shows its document: view kind, formatting marks, field codes.</summary>
    Public Class View

        Private ReadOnly _document As Document

        Friend Sub New(ByVal document As Document)
            _document = document
        End Sub

        Public Property Type As WdViewType = WdViewType.wdPrintView
        ''' <summary>True while print preview shows the document (the magnifier pointer).</summary>
        Public Property Magnifier As Boolean
        Public Property ShowTabs As Boolean
        Public Property ShowSpaces As Boolean
        Public Property ShowParagraphs As Boolean
        Public Property ShowHyphens As Boolean
        Public Property ShowHiddenText As Boolean
        Public Property ShowObjectAnchors As Boolean
        Public Property ShowAll As Boolean
        Public Property ShowFieldCodes As Boolean
        Public Property ShowPicturePlaceHolders As Boolean

    End Class

    Public Class Documents
        Implements IEnumerable

        Private ReadOnly _app As _Application
        Private ReadOnly _list As New List(Of Document)
        Private _newCount As Integer

        Friend Sub New(ByVal app As _Application)
            _app = app
        End Sub

        Friend Property Active As Document

        Friend ReadOnly Property All As List(Of Document)
            Get
                Return _list
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                _app.CheckAlive()
                Return _list.Count
            End Get
        End Property

        ''' <summary>A document by its 1-based index or its name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Document
            Get
                _app.CheckAlive()
                If TypeOf Index Is String Then
                    Dim found As Document = _list.Find(Function(d) String.Equals(d.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("The requested member of the collection does not exist.", &H800A16C9)
                    Return found
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > _list.Count Then Throw New COMException("The requested member of the collection does not exist.", &H800A16C9)
                Return _list(i - 1)
            End Get
        End Property

        ''' <summary>Opens a document from disk (a .docx is read for what the stand-in keeps); an open one is activated.</summary>
        Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing, Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing, Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            _app.CheckAlive()
            Dim path As String = CStr(FileName)
            ' ReadOnly, the passwords, Format, Encoding and Visible are ignored here, unlike Word,
            ' which honours them, for example by opening the file read-only.
            If Not IO.Path.IsPathRooted(path) AndAlso _app.FileOpenDirectory.Length > 0 Then path = IO.Path.Combine(_app.FileOpenDirectory, path)
            path = IO.Path.GetFullPath(path)
            If Not IO.File.Exists(path) Then Throw New COMException("Sorry, we couldn't find your file. (" & path & ")", &H800A1436)
            Dim doc As Document = _list.Find(Function(d) String.Equals(d.FullName, path, StringComparison.OrdinalIgnoreCase))
            If doc Is Nothing Then
                doc = New Document(_app, path)
                DocxReader.Load(doc, path)
                _list.Add(doc)
            End If
            Active = doc
            Return doc
        End Function

        ''' <summary>A new blank document, "Document1", "Document2"...</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing, Optional ByVal NewTemplate As Object = Nothing, Optional ByVal DocumentType As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Document
            _app.CheckAlive()
            _newCount += 1
            ' Template is ignored and the new document is always blank, unlike Word, which bases
            ' it on the given template.
            Dim doc As New Document(_app, "Document" & _newCount)
            If Visible IsNot Nothing AndAlso TypeOf Visible Is Boolean Then doc.ActiveWindow.Visible = CBool(Visible)
            _list.Add(doc)
            Active = doc
            Return doc
        End Function

        Friend Sub Remove(ByVal doc As Document)
            _list.Remove(doc)
            If Active Is doc Then Active = If(_list.Count > 0, _list(_list.Count - 1), Nothing)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            _app.CheckAlive()
            Return New List(Of Document)(_list).GetEnumerator()
        End Function

    End Class

End Namespace
