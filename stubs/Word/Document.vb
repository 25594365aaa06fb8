' Stand-in for Microsoft Office (Word object model): not the real product; only the members this project calls.
' A Word document kept in memory: sections with their headers and footers, paragraphs (text runs and
' fields), tables (cells with borders and shading), bookmarks, floating shapes, page setup, theme and
' mail-merge state. A document opened from disk is read from its .docx (DocxReader); Save marks the
' in-memory state saved and does not write the file back.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Each Document owns its window, command bars and section list, and starts with one section
    ''' holding one empty paragraph. Paragraphs, Range, Fields, Tables and the property views are
    ''' built afresh from that list on every call. Most accessors first check that both the
    ''' application and the document are still open.
    ''' </summary>
    Public Class Document

        Private ReadOnly _app As _Application
        Private ReadOnly _window As Window
        Private ReadOnly _commandBars As New CommandBars
        Private _closed As Boolean

        Friend ReadOnly SectionList As New List(Of Section)
        Friend ReadOnly BookmarkNames As New List(Of String)
        Friend ReadOnly ShapeList As New List(Of Shape)
        Friend Property PageBreaks As Integer
        Friend Property Title As String = ""

        Friend Sub New(ByVal app As _Application, ByVal fullName As String)
            _app = app
            Me.FullName = fullName
            _window = New Window(Me)
            SectionList.Add(New Section(Me, Nothing))
            SectionList(0).Body.Add(New Paragraph(Me))
            AddHandler _commandBars.MsoExecuted, AddressOf OnMsoExecuted
        End Sub

        Friend ReadOnly Property App As _Application
            Get
                Return _app
            End Get
        End Property

        Private Sub CheckOpen()
            _app.CheckAlive()
            If _closed Then Throw New COMException("The object has been deleted.", &H800A16C7)
        End Sub

        Public ReadOnly Property FullName As String

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(FullName)
            End Get
        End Property

        ''' <summary>The folder of the file; "" for a document never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                If Not IO.Path.IsPathRooted(FullName) Then Return ""
                Return IO.Path.GetDirectoryName(FullName)
            End Get
        End Property

        Public Property Saved As Boolean = True
        Public Property ShowSpellingErrors As Boolean = True
        Public Property ShowGrammaticalErrors As Boolean = True
        Public ReadOnly Property Envelope As New Envelope
        Public ReadOnly Property MailMerge As New MailMerge
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property DocumentTheme As New OfficeTheme

        Public ReadOnly Property CommandBars As CommandBars
            Get
                CheckOpen()
                Return _commandBars
            End Get
        End Property

        ''' <summary>Closing print preview by its ribbon command.</summary>
        Private Sub OnMsoExecuted(ByVal idMso As String)
            If idMso = "PrintPreviewClose" Then
                _window.View.Magnifier = False
                If _window.View.Type = WdViewType.wdPrintPreview Then _window.View.Type = WdViewType.wdPrintView
            End If
        End Sub

        Public ReadOnly Property ActiveWindow As Window
            Get
                CheckOpen()
                Return _window
            End Get
        End Property

        Public Sub Activate()
            CheckOpen()
            _app.Documents.Active = Me
        End Sub

        Public Sub Save()
            CheckOpen()
            Saved = True
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            CheckOpen()
            ' With no save option the document closes unsaved and no prompt is shown, unlike Word,
            ' which asks the user when there are unsaved changes.
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso (CInt(SaveChanges) = WdSaveOptions.wdSaveChanges OrElse (TypeOf SaveChanges Is Boolean AndAlso CBool(SaveChanges))) Then Save()
            _app.Documents.Remove(Me)
            _closed = True
        End Sub

        ''' <summary>Paragraphs of the main text, those in table cells included, in order.</summary>
        Friend Function BodyParagraphs() As List(Of Paragraph)
            Dim list As New List(Of Paragraph)
            For Each section As Section In SectionList
                Story.CollectParagraphs(section.Body, list)
            Next
            Return list
        End Function

        Friend Function AllFields() As List(Of Field)
            Dim list As New List(Of Field)
            For Each p As Paragraph In BodyParagraphs()
                list.AddRange(p.Fields)
            Next
            Return list
        End Function

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                CheckOpen()
                Return New Paragraphs(BodyParagraphs())
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            CheckOpen()
            ' Start and End are ignored, so the range always spans the whole main text, unlike
            ' Word, where they bound it by character position.
            Return New Range(Me, AddressOf BodyParagraphs)
        End Function

        Public ReadOnly Property Fields As Fields
            Get
                CheckOpen()
                Return New Fields(Range())
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                CheckOpen()
                Return New Bookmarks(BookmarkNames)
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                CheckOpen()
                Dim list As New List(Of Table)
                For Each section As Section In SectionList
                    For Each block As Object In section.Body
                        If TypeOf block Is Table Then list.Add(DirectCast(block, Table))
                    Next
                Next
                Return New Tables(list)
            End Get
        End Property

        Public ReadOnly Property Sections As Sections
            Get
                CheckOpen()
                Return New Sections(SectionList)
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                CheckOpen()
                Return New Shapes(Me, ShapeList)
            End Get
        End Property

        Public ReadOnly Property TablesOfContents As TablesOfContents
            Get
                CheckOpen()
                Return New TablesOfContents(AllFields().FindAll(Function(f) f.Type = WdFieldType.wdFieldTOC).Count)
            End Get
        End Property

        ''' <summary>Late-bound document properties ("item", then "value"), as Word exposes them.</summary>
        Public ReadOnly Property BuiltInDocumentProperties As Object
            Get
                CheckOpen()
                Return New DocumentProperties(Me)
            End Get
        End Property

    End Class

    Public Class Envelope
        Public Property DefaultSize As String = "Size 10"
    End Class

    Public Class MailMerge
        Public Property MainDocumentType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument
    End Class

    Public Class PageSetup
        ''' <summary>Word gives these as Integer: -1 (True) or 0.</summary>
        Public Property DifferentFirstPageHeaderFooter As Integer
        Public Property OddAndEvenPagesHeaderFooter As Integer
    End Class

    Public Class TablesOfContents
        Friend Sub New(ByVal count As Integer)
            Me.Count = count
        End Sub
        Public ReadOnly Property Count As Integer
    End Class

    Public Class DocumentProperties
        Private ReadOnly _doc As Document
        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub
        Public ReadOnly Property item(ByVal Index As Object) As DocumentProperty
            Get
                Select Case CType(Index, WdBuiltInProperty)
                    Case WdBuiltInProperty.wdPropertyWords
                        Dim text As String = _doc.Range().Text
                        Return New DocumentProperty(text.Split(New Char() {" "c, ChrW(13), ChrW(9), ChrW(11)}, StringSplitOptions.RemoveEmptyEntries).Length)
                    Case WdBuiltInProperty.wdPropertyTitle
                        Return New DocumentProperty(_doc.Title)
                    ' Any other built-in property gives "" here, unlike Word, which returns its
                    ' stored value, such as the author.
                    Case Else
                        Return New DocumentProperty("")
                End Select
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Friend Sub New(ByVal value As Object)
            Me.value = value
        End Sub
        Public ReadOnly Property value As Object
    End Class

    Public Class Bookmarks
        Private ReadOnly _names As List(Of String)
        Friend Sub New(ByVal names As List(Of String))
            _names = names
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _names.Count
            End Get
        End Property
        Public Function Exists(ByVal Name As String) As Boolean
            Return _names.Exists(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

End Namespace
