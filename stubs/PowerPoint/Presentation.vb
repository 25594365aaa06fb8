' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' A presentation: slides, slide master(s) with their layouts, page setup, slide show settings,
' sections, tags and its document windows, kept in memory; Save writes PresentationFile's format.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Presentation
        Inherits _Presentation
        Friend Sub New(ByVal app As _Application)
            MyBase.New(app)
        End Sub
    End Class

    Public Class _Presentation
        Friend ReadOnly App As _Application
        Friend ReadOnly OwnWindows As New List(Of DocumentWindow)
        Friend ReadOnlyFlag As Boolean
        Private _fullName As String = ""
        Private _closed As Boolean

        Friend Sub New(ByVal app As _Application)
            Me.App = app
            Slides = New Slides(Me)
            Designs = New Designs(Me)
            Designs.AddDefault()
            NotesMaster = New Master(Me, "Masque des pages de notes")
            HandoutMaster = New Master(Me, "Masque du document")
        End Sub

        Friend Sub CheckOpen()
            App.CheckAlive()
            If _closed Then Throw New COMException("Presentation (unknown member) : Object does not exist.", &H80048240)
        End Sub

        Public ReadOnly Property Application As _Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Slides As Slides
        Public ReadOnly Property Designs As Designs
        Public ReadOnly Property NotesMaster As Master
        Public ReadOnly Property HandoutMaster As Master
        Public ReadOnly Property PageSetup As New PageSetup
        Public ReadOnly Property SlideShowSettings As New SlideShowSettings(Me)
        Public ReadOnly Property SectionProperties As New SectionProperties
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public Property Saved As MsoTriState = MsoTriState.msoTrue
        Public Property Final As Boolean
        Public Property SnapToGrid As MsoTriState = MsoTriState.msoTrue
        ''' <summary>
        ''' Password is only stored here; in PowerPoint a non-empty password encrypts the file when
        ''' it is saved.
        ''' </summary>
        Public Property Password As String = ""
        Public Property TemplateName As String = ""
        Public ReadOnly Property Signatures As New SignatureSet
        Public ReadOnly Property BuiltInDocumentProperties As New DocumentProperties

        Public ReadOnly Property SlideMaster As Master
            Get
                CheckOpen()
                Return Designs(1).SlideMaster
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                CheckOpen()
                Return _fullName
            End Get
        End Property

        Friend WriteOnly Property FullNameSet As String
            Set(ByVal value As String)
                _fullName = value
            End Set
        End Property

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(_fullName.Replace("\"c, IO.Path.DirectorySeparatorChar))
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                If Not IO.Path.IsPathRooted(_fullName) Then Return ""
                Return IO.Path.GetDirectoryName(_fullName)
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As MsoTriState
            Get
                Return If(ReadOnlyFlag, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Windows As DocumentWindows
            Get
                CheckOpen()
                Dim w As New DocumentWindows
                w.List.AddRange(OwnWindows)
                Return w
            End Get
        End Property

        Public ReadOnly Property SlideShowWindow As SlideShowWindow
            Get
                For Each w As SlideShowWindow In App.ShowWindows.List
                    If w.Presentation Is Me Then Return w
                Next
                Throw New COMException("Presentation.SlideShowWindow : Object does not exist.", &H80048240)
            End Get
        End Property

        Public Function NewWindow() As DocumentWindow
            CheckOpen()
            Dim w As New DocumentWindow(Me)
            OwnWindows.Add(w)
            App.AllWindows.Add(w)
            App.Active = w
            Return w
        End Function

        Public Sub Save()
            CheckOpen()
            If Not IO.Path.IsPathRooted(_fullName) Then Throw New COMException("Presentation.Save : the presentation has no file yet.", &H80004005)
            PresentationFile.Write(Me, _fullName, False)
            Saved = MsoTriState.msoTrue
        End Sub

        Public Sub SaveAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            CheckOpen()
            Dim full As String = IO.Path.GetFullPath(FileName)
            ' Every FileFormat except ppSaveAsXMLPresentation writes the same PresentationFile
            ' format, and EmbedTrueTypeFonts is ignored; PowerPoint writes PDF, images and the
            ' other formats each in its own form.
            PresentationFile.Write(Me, full, FileFormat = PpSaveAsFileType.ppSaveAsXMLPresentation)
            _fullName = full
            Saved = MsoTriState.msoTrue
        End Sub

        Public Sub SaveCopyAs(ByVal FileName As String, Optional ByVal FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional ByVal EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            CheckOpen()
            PresentationFile.Write(Me, IO.Path.GetFullPath(FileName), FileFormat = PpSaveAsFileType.ppSaveAsXMLPresentation)
        End Sub

        Public Sub Close()
            If _closed Then Return
            App.CheckAlive()
            _closed = True
            App.Presentations.Remove(Me)
        End Sub

        Public Sub ApplyTemplate(ByVal FileName As String)
            CheckOpen()
            Dim other As New Presentation(App)
            ' A missing template file is not an error here, and only the first master's theme
            ' name, theme and background are copied. PowerPoint fails on a missing file and also
            ' applies the template's masters and layouts.
            If IO.File.Exists(FileName) Then PresentationFile.Read(other, IO.Path.GetFullPath(FileName))
            Dim master As Master = SlideMaster
            master.ThemeName = If(other.SlideMaster.ThemeName <> "Office", other.SlideMaster.ThemeName, IO.Path.GetFileNameWithoutExtension(FileName))
            master.Theme.CopyFrom(other.SlideMaster.Theme)
            master.Background.CopyFrom(other.SlideMaster.Background)
            TemplateName = IO.Path.GetFileName(FileName)
            Saved = MsoTriState.msoFalse
        End Sub

        Public Sub ApplyTheme(ByVal themeName As String)
            ApplyTemplate(themeName)
        End Sub

        Friend Sub Changed()
            Saved = MsoTriState.msoFalse
        End Sub
    End Class

    Public Class PageSetup
        Private _size As PpSlideSizeType = PpSlideSizeType.ppSlideSizeOnScreen
        Public Property SlideWidth As Single = 720
        Public Property SlideHeight As Single = 540
        Public Property FirstSlideNumber As Integer = 1
        Public Property SlideOrientation As MsoOrientation = MsoOrientation.msoOrientationHorizontal
        Public Property NotesOrientation As MsoOrientation = MsoOrientation.msoOrientationVertical
        Public Property SlideSize As PpSlideSizeType
            Get
                Return _size
            End Get
            Set(ByVal value As PpSlideSizeType)
                _size = value
                ' Sizes not listed here keep the current width and height. Setting SlideWidth or
                ' SlideHeight does not change SlideSize to ppSlideSizeCustom, unlike PowerPoint.
                Select Case value
                    Case PpSlideSizeType.ppSlideSizeOnScreen : SlideWidth = 720 : SlideHeight = 540
                    Case PpSlideSizeType.ppSlideSizeOnScreen16x9 : SlideWidth = 720 : SlideHeight = 405
                    Case PpSlideSizeType.ppSlideSizeA4Paper : SlideWidth = 780 : SlideHeight = 540
                    Case PpSlideSizeType.ppSlideSizeLetterPaper : SlideWidth = 720 : SlideHeight = 540
                End Select
            End Set
        End Property
    End Class

    Public Class PrintOptions
        Public Property OutputType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides
        Public Property RangeType As PpPrintRangeType = PpPrintRangeType.ppPrintAll
    End Class

    Public Class SlideShowSettings
        Private ReadOnly _pres As Presentation
        Friend Sub New(ByVal pres As Presentation)
            _pres = pres
        End Sub
        Public Property StartingSlide As Integer = 1
        Public Property EndingSlide As Integer = 1
        Public Property RangeType As PpSlideShowRangeType = PpSlideShowRangeType.ppShowAll
        Public Property AdvanceMode As PpSlideShowAdvanceMode = PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings
        Public Property LoopUntilStopped As MsoTriState = MsoTriState.msoFalse
        Public Property ShowWithAnimation As MsoTriState = MsoTriState.msoTrue
        Public Property SlideShowName As String = ""
        Public ReadOnly Property PointerColor As New ColorFormat
        Public ReadOnly Property NamedSlideShows As New NamedSlideShows

        ''' <summary>Starts the slide show: a slide-show window over the presentation, listed by Application.SlideShowWindows.</summary>
        Public Function Run() As SlideShowWindow
            _pres.CheckOpen()
            Dim w As New SlideShowWindow(_pres)
            _pres.App.ShowWindows.List.Add(w)
            Return w
        End Function
    End Class

    Public Class NamedSlideShows
        Inherits PpCollection(Of NamedSlideShow)
        Public Function Add(ByVal Name As String, ByVal safeArrayOfSlideIDs As Object) As NamedSlideShow
            Dim s As New NamedSlideShow With {.Name = Name}
            For Each id As Object In DirectCast(safeArrayOfSlideIDs, IEnumerable)
                s.Ids.Add(CInt(id))
            Next
            List.Add(s)
            Return s
        End Function
    End Class

    Public Class NamedSlideShow
        Public Property Name As String
        Friend ReadOnly Ids As New List(Of Integer)
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property
        ''' <summary>
        ''' Delete does nothing here; in PowerPoint it removes the named show from the presentation.
        ''' </summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class SlideShowWindow
        Friend Sub New(ByVal pres As Presentation)
            Me.Presentation = pres
            View = New SlideShowView(Me)
        End Sub
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property View As SlideShowView
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single = 720
        Public Property Height As Single = 540
        ''' <summary>
        ''' Activate does nothing here; PowerPoint brings the slide-show window to the front.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class SlideShowView
        Private ReadOnly _window As SlideShowWindow
        Private _position As Integer = 1
        Friend Sub New(ByVal window As SlideShowWindow)
            _window = window
            Dim s As Integer = window.Presentation.SlideShowSettings.StartingSlide
            If window.Presentation.SlideShowSettings.RangeType = PpSlideShowRangeType.ppShowAll Then s = 1
            _position = Math.Max(1, s)
        End Sub
        Public ReadOnly Property Slide As Slide
            Get
                Return _window.Presentation.Slides(_position)
            End Get
        End Property
        Public ReadOnly Property CurrentShowPosition As Integer
            Get
                Return _position
            End Get
        End Property
        Public Sub [Next]()
            If _position < _window.Presentation.Slides.Count Then _position += 1
        End Sub
        Public Sub Previous()
            If _position > 1 Then _position -= 1
        End Sub
        Public Sub GotoSlide(ByVal Index As Integer, Optional ByVal ResetSlide As MsoTriState = MsoTriState.msoTrue)
            _position = Index
        End Sub
        Public Sub [Exit]()
            _window.Presentation.App.ShowWindows.List.Remove(_window)
        End Sub
    End Class

    Public Class SectionProperties
        Friend ReadOnly Names As New List(Of String)
        ' First slide (1-based index) of each section.
        Friend ReadOnly Firsts As New List(Of Integer)
        Public ReadOnly Property Count As Integer
            Get
                Return Names.Count
            End Get
        End Property
        Public Function Name(ByVal sectionIndex As Integer) As String
            Return Names(sectionIndex - 1)
        End Function
        Public Function FirstSlide(ByVal sectionIndex As Integer) As Integer
            Return Firsts(sectionIndex - 1)
        End Function
        Public Sub Rename(ByVal sectionIndex As Integer, ByVal sectionName As String)
            Names(sectionIndex - 1) = sectionName
        End Sub
        ''' <summary>
        ''' deleteSlides is ignored and the slides stay; PowerPoint also deletes the section's
        ''' slides when it is True.
        ''' </summary>
        Public Sub Delete(ByVal sectionIndex As Integer, ByVal deleteSlides As Boolean)
            Names.RemoveAt(sectionIndex - 1)
            Firsts.RemoveAt(sectionIndex - 1)
        End Sub
        ''' <summary>The section (1-based) a slide index falls in; 0 when there is none.</summary>
        Friend Function SectionOf(ByVal slideIndex As Integer) As Integer
            Dim s As Integer = 0
            For i As Integer = 0 To Firsts.Count - 1
                If Firsts(i) <= slideIndex Then s = i + 1
            Next
            Return s
        End Function
        Friend Sub SlideInserted(ByVal index As Integer)
            For i As Integer = 0 To Firsts.Count - 1
                If Firsts(i) > index OrElse (Firsts(i) = index AndAlso i > 0) Then Firsts(i) += 1
            Next
        End Sub
        Friend Sub SlideRemoved(ByVal index As Integer)
            For i As Integer = 0 To Firsts.Count - 1
                If Firsts(i) > index Then Firsts(i) -= 1
            Next
        End Sub
    End Class

    Public Class Tags
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _values As New List(Of String)
        Public ReadOnly Property Count As Integer
            Get
                Return _names.Count
            End Get
        End Property
        Public Sub Add(ByVal Name As String, ByVal Value As String)
            Dim i As Integer = _names.FindIndex(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then
                _values(i) = Value
            Else
                _names.Add(Name.ToUpperInvariant())
                _values.Add(Value)
            End If
        End Sub
        Public Sub Delete(ByVal Name As String)
            Dim i As Integer = _names.FindIndex(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then
                _names.RemoveAt(i)
                _values.RemoveAt(i)
            End If
        End Sub
        ''' <summary>The value of a tag; an empty string when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As String
            Get
                Dim i As Integer = _names.FindIndex(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
                Return If(i >= 0, _values(i), "")
            End Get
        End Property
        Public Function Name(ByVal Index As Integer) As String
            Return _names(Index - 1)
        End Function
        Public Function Value(ByVal Index As Integer) As String
            Return _values(Index - 1)
        End Function
        Friend Sub CopyTo(ByVal other As Tags)
            For i As Integer = 0 To _names.Count - 1
                other.Add(_names(i), _values(i))
            Next
        End Sub
    End Class

    Public Class DocumentProperties
        Private ReadOnly _values As New Dictionary(Of String, DocumentProperty)(StringComparer.OrdinalIgnoreCase)
        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim key As String = CStr(Index)
                ' Any name is accepted and created with an empty value; PowerPoint raises an error
                ' for a built-in property name it does not know.
                If Not _values.ContainsKey(key) Then _values(key) = New DocumentProperty With {.Name = key, .Value = ""}
                Return _values(key)
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

End Namespace
