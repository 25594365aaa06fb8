' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' Slides, designs, slide masters and their custom layouts; a slide made from a layout gets copies
' of the layout's placeholders.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    ''' <summary>What slides, layouts and masters share: shapes, background, tags, a name.</summary>
    Public MustInherit Class SlideBase
        Friend ReadOnly Pres As Presentation
        Friend Sub New(ByVal pres As Presentation)
            Me.Pres = pres
            Shapes = New Shapes(Me)
        End Sub
        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property Background As New Background
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property HeadersFooters As New HeadersFooters
        Public Property Name As String = ""
        Public Property FollowMasterBackground As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property Application As _Application
            Get
                Return Pres.App
            End Get
        End Property
        Public ReadOnly Property Parent As Presentation
            Get
                Return Pres
            End Get
        End Property
        Public ReadOnly Property Height As Single
            Get
                Return Pres.PageSetup.SlideHeight
            End Get
        End Property
        Public ReadOnly Property Width As Single
            Get
                Return Pres.PageSetup.SlideWidth
            End Get
        End Property
        ''' <summary>
        ''' Select has an empty body in this stub and changes nothing, not even the window's
        ''' Selection. In PowerPoint, Select selects the slide in the active window.
        ''' </summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class Background
        Public ReadOnly Property Fill As New FillFormat
        Friend Sub CopyFrom(ByVal other As Background)
            Fill.CopyFrom(other.Fill)
        End Sub
    End Class

    Public Class HeadersFooters
        Public ReadOnly Property Footer As New HeaderFooter
        Public ReadOnly Property SlideNumber As New HeaderFooter
        Public ReadOnly Property DateAndTime As New HeaderFooter
        Public ReadOnly Property Header As New HeaderFooter
    End Class

    Public Class HeaderFooter
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Text As String = ""
    End Class

    Public Class Designs
        Inherits PpCollection(Of Design)
        Private ReadOnly _pres As Presentation
        Friend Sub New(ByVal pres As Presentation)
            _pres = pres
        End Sub
        Friend Sub AddDefault()
            List.Add(New Design(_pres, "Thème Office"))
        End Sub
        Public Function Add(ByVal designName As String, Optional ByVal Index As Integer = -1) As Design
            Dim d As New Design(_pres, designName)
            If Index < 1 OrElse Index > List.Count Then List.Add(d) Else List.Insert(Index - 1, d)
            Return d
        End Function
        Public Function Load(ByVal TemplateName As String, Optional ByVal Index As Integer = -1) As Design
            Dim other As New Presentation(_pres.App)
            ' When TemplateName names no existing file, this stub still adds a design that carries
            ' a default theme. PowerPoint raises an error when it cannot open the template.
            If IO.File.Exists(TemplateName) Then PresentationFile.Read(other, IO.Path.GetFullPath(TemplateName))
            Dim d As Design = Add(IO.Path.GetFileNameWithoutExtension(TemplateName), Index)
            d.SlideMaster.Theme.CopyFrom(other.SlideMaster.Theme)
            d.SlideMaster.ThemeName = other.SlideMaster.ThemeName
            Return d
        End Function
        Friend Sub Remove(ByVal d As Design)
            List.Remove(d)
        End Sub
    End Class

    Public Class Design
        Friend ReadOnly Pres As Presentation
        Friend Sub New(ByVal pres As Presentation, ByVal name As String)
            Me.Pres = pres
            Me.Name = name
            SlideMaster = New Master(pres, name, Me)
        End Sub
        Public Property Name As String
        Public ReadOnly Property SlideMaster As Master
        Public Property Preserved As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property Index As Integer
            Get
                Return Pres.Designs.List.IndexOf(Me) + 1
            End Get
        End Property
        Public Sub Delete()
            Pres.Designs.Remove(Me)
        End Sub
    End Class

    Public Class Master
        Inherits SlideBase
        Friend ThemeName As String = "Office"
        Friend Sub New(ByVal pres As Presentation, ByVal name As String, Optional ByVal design As Design = Nothing)
            MyBase.New(pres)
            Me.Name = name
            Me.Design = design
            TextStyles.Owner = Me
            CustomLayouts = New CustomLayouts(Me)
            If design IsNot Nothing Then
                Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.6, 648, 90)
                Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody, 36, 126, 648, 356.4)
                CustomLayouts.AddFooters(Shapes)
                CustomLayouts.AddDefaults()
            End If
        End Sub
        Public ReadOnly Property Design As Design
        Public ReadOnly Property CustomLayouts As CustomLayouts
        Public ReadOnly Property Theme As New OfficeThemeState
        Public ReadOnly Property TextStyles As New TextStyles
    End Class

    ''' <summary>The theme of a master, handed out as Office.Core's OfficeTheme.</summary>
    Public Class OfficeThemeState
        Inherits OfficeTheme
        Friend Sub CopyFrom(ByVal other As OfficeTheme)
            For i As Integer = 1 To 12
                ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB = other.ThemeColorScheme.Colors(CType(i, MsoThemeColorSchemeIndex)).RGB
            Next
            For i As Integer = 1 To 3
                ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name = other.ThemeFontScheme.MajorFont(CType(i, MsoFontLanguageIndex)).Name
                ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name = other.ThemeFontScheme.MinorFont(CType(i, MsoFontLanguageIndex)).Name
            Next
        End Sub
    End Class

    Public Class TextStyles
        Private ReadOnly _styles As New Dictionary(Of PpTextStyleType, TextStyle)
        ''' <summary>The master whose body placeholder carries the body style (as the master view shows it).</summary>
        Friend Owner As Master
        Default Public ReadOnly Property Item(ByVal Type As PpTextStyleType) As TextStyle
            Get
                If Type = PpTextStyleType.ppBodyStyle AndAlso Owner IsNot Nothing Then
                    Dim body As Shape = Owner.Shapes.List.FirstOrDefault(Function(sh) sh.TypeValue = MsoShapeType.msoPlaceholder AndAlso sh.PlaceholderKind = PpPlaceholderType.ppPlaceholderBody)
                    If body IsNot Nothing Then Return New TextStyle(body.Store)
                End If
                If Not _styles.ContainsKey(Type) Then _styles(Type) = New TextStyle
                Return _styles(Type)
            End Get
        End Property
    End Class

    Public Class TextStyle
        Friend ReadOnly Store As New TextStore
        Friend Sub New(ByVal store As TextStore)
            Me.Store = store
        End Sub
        Friend Sub New()
            Store.SetText(TextStore.OutlineSample)
            For i As Integer = 0 To 4
                Store.Paras(i).IndentLevel = i + 1
            Next
        End Sub
        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return New TextFrame(Store, Nothing)
            End Get
        End Property
        Public ReadOnly Property Ruler As Ruler
            Get
                Return TextFrame.Ruler
            End Get
        End Property
        Public ReadOnly Property Levels As TextStyleLevels
            Get
                Return New TextStyleLevels(Store)
            End Get
        End Property
    End Class

    Public Class TextStyleLevels
        Inherits PpCollection(Of TextStyleLevel)
        Friend Sub New(ByVal store As TextStore)
            For i As Integer = 1 To 5
                List.Add(New TextStyleLevel(store))
            Next
        End Sub
    End Class

    Public Class TextStyleLevel
        Private ReadOnly _store As TextStore
        Friend Sub New(ByVal store As TextStore)
            _store = store
        End Sub
        Public ReadOnly Property Font As Font
            Get
                ' Every level reads the format at the start of one shared store, so all five
                ' levels return the same font and paragraph format. In PowerPoint, each level of a
                ' text style has its own formatting.
                Return New TextRange(_store, 0, 0).Font
            End Get
        End Property
        Public ReadOnly Property ParagraphFormat As ParagraphFormat
            Get
                Return New TextRange(_store, 0, 0).ParagraphFormat
            End Get
        End Property
    End Class

    Public Class CustomLayouts
        Inherits PpCollection(Of CustomLayout)
        Private ReadOnly _master As Master
        Friend Sub New(ByVal master As Master)
            _master = master
        End Sub

        ' The layouts of a new master, in PowerPoint's order (the first is the title slide).
        Friend Sub AddDefaults()
            Dim names() As String = {"Diapositive de titre", "Titre et contenu", "Titre de section", "Deux contenus", "Comparaison", "Titre seul", "Vide", "Contenu avec légende", "Image avec légende"}
            For i As Integer = 0 To names.Length - 1
                Dim l As New CustomLayout(_master, names(i))
                Select Case i
                    Case 0
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderCenterTitle, 54, 167.8, 612, 115.8)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderSubtitle, 108, 306, 504, 138)
                    Case 1
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.6, 648, 90)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderObject, 36, 126, 648, 356.4)
                    Case 2
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 56.9, 347, 612, 107.2)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody, 56.9, 228.9, 612, 118.1)
                    Case 3, 4
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.6, 648, 90)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderObject, 36, 126, 318, 356.4)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderObject, 366, 126, 318, 356.4)
                    Case 5
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.6, 648, 90)
                    Case 7
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.5, 236.9, 91.5)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderObject, 281.5, 21.5, 402.5, 460.9)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody, 36, 113, 236.9, 369.4)
                    Case 8
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 141.1, 378, 432, 44.6)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderPicture, 141.1, 48.3, 432, 324)
                        l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody, 141.1, 422.6, 432, 63.4)
                End Select
                AddFooters(l.Shapes)
                List.Add(l)
            Next
        End Sub

        ' The date, footer and slide number placeholders every master and layout holds.
        Friend Shared Sub AddFooters(ByVal shapes As Shapes)
            shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderDate, 36, 500.5, 168, 28.8)
            shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderFooter, 246, 500.5, 228, 28.8)
            shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderSlideNumber, 516, 500.5, 168, 28.8)
        End Sub

        Public Function Add(ByVal Index As Integer) As CustomLayout
            Dim l As New CustomLayout(_master, "Disposition personnalisée")
            l.Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 36, 21.6, 648, 90)
            AddFooters(l.Shapes)
            If Index < 1 OrElse Index > List.Count Then List.Add(l) Else List.Insert(Index - 1, l)
            Return l
        End Function

        Friend Sub Remove(ByVal l As CustomLayout)
            List.Remove(l)
        End Sub

        ''' <summary>Item by PpSlideLayout value: the stand-in's nth layout, as the callers use it.</summary>
        Friend Function IndexOf(ByVal l As CustomLayout) As Integer
            Return List.IndexOf(l) + 1
        End Function
    End Class

    Public Class CustomLayout
        Inherits SlideBase
        Friend ReadOnly Master As Master
        Friend Sub New(ByVal master As Master, ByVal name As String)
            MyBase.New(master.Pres)
            Me.Master = master
            Me.Name = name
        End Sub
        Public ReadOnly Property Design As Design
            Get
                Return Master.Design
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return Master.CustomLayouts.IndexOf(Me)
            End Get
        End Property
        Public Property Preserved As MsoTriState = MsoTriState.msoFalse
        Public Sub Delete()
            Master.CustomLayouts.Remove(Me)
        End Sub
        Public Function Duplicate() As CustomLayout
            Dim l As New CustomLayout(Master, Name)
            For Each s As Shape In Shapes.List
                l.Shapes.AddCopy(s)
            Next
            Master.CustomLayouts.List.Insert(Index, l)
            Return l
        End Function
    End Class

    Public Class Slides
        Inherits PpCollection(Of Slide)
        Private ReadOnly _pres As Presentation
        Private _nextId As Integer = 256
        Friend Sub New(ByVal pres As Presentation)
            _pres = pres
        End Sub

        Friend Function NewId() As Integer
            _nextId += 1
            Return _nextId - 1
        End Function

        Private Function Insert(ByVal Index As Integer, ByVal s As Slide) As Slide
            ' This stub turns an Index below 1 or above Count + 1 into an append. PowerPoint
            ' raises an error when the index is out of range.
            If Index < 1 OrElse Index > List.Count Then Index = List.Count + 1
            List.Insert(Index - 1, s)
            _pres.SectionProperties.SlideInserted(Index)
            _pres.Changed()
            Return s
        End Function

        Public Function AddSlide(ByVal Index As Integer, ByVal pCustomLayout As CustomLayout) As Slide
            _pres.CheckOpen()
            Return Insert(Index, New Slide(_pres, pCustomLayout))
        End Function

        Public Function Add(ByVal Index As Integer, ByVal Layout As PpSlideLayout) As Slide
            _pres.CheckOpen()
            Dim layouts As CustomLayouts = _pres.SlideMaster.CustomLayouts
            Dim pick As Integer = 2
            ' Only these four PpSlideLayout values pick a layout by position. Every other value
            ' falls back to the second layout, and a master with fewer layouts gives its last one.
            ' PowerPoint applies the layout that matches the requested type.
            Select Case Layout
                Case PpSlideLayout.ppLayoutTitle : pick = 1
                Case PpSlideLayout.ppLayoutTitleOnly : pick = 6
                Case PpSlideLayout.ppLayoutBlank : pick = 7
                Case PpSlideLayout.ppLayoutTwoColumnText : pick = 4
            End Select
            Dim s As New Slide(_pres, layouts(Math.Min(pick, layouts.Count)))
            s.LayoutValue = Layout
            Return Insert(Index, s)
        End Function

        Public Function Range(Optional ByVal Index As Object = Nothing) As SlideRange
            Dim r As New SlideRange
            If Index Is Nothing Then
                r.List.AddRange(List)
            ElseIf TypeOf Index Is Array Then
                For Each i As Object In DirectCast(Index, Array)
                    r.List.Add(Item(i))
                Next
            Else
                r.List.Add(Item(Index))
            End If
            Return r
        End Function

        Public Function FindBySlideID(ByVal SlideID As Integer) As Slide
            For Each s As Slide In List
                If s.SlideID = SlideID Then Return s
            Next
            Throw New COMException("Slides.FindBySlideID : no slide with this id.", &H80048240)
        End Function

        Friend Sub Remove(ByVal s As Slide)
            Dim i As Integer = List.IndexOf(s) + 1
            List.Remove(s)
            _pres.SectionProperties.SlideRemoved(i)
            _pres.Changed()
        End Sub
    End Class

    Public Class Slide
        Inherits _Slide
        Friend Sub New(ByVal pres As Presentation, ByVal layout As CustomLayout, Optional ByVal isNotes As Boolean = False)
            MyBase.New(pres, layout, isNotes)
        End Sub
    End Class

    Public Class _Slide
        Inherits SlideBase
        Friend LayoutValue As PpSlideLayout = PpSlideLayout.ppLayoutCustom
        Private _layout As CustomLayout
        Friend Sub New(ByVal pres As Presentation, ByVal layout As CustomLayout, ByVal isNotes As Boolean)
            MyBase.New(pres)
            If isNotes Then
                Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderTitle, 90, 54, 540, 405).TextFrame.DeleteText()
                Shapes.AddPlaceholder(PpPlaceholderType.ppPlaceholderBody, 72, 484, 576, 324).TextFrame.DeleteText()
                Return
            End If
            _layout = layout
            SlideID = pres.Slides.NewId()
            Name = "Diapositive" & SlideID
            If layout IsNot Nothing Then
                For Each s As Shape In layout.Shapes.List
                    If s.Type = MsoShapeType.msoPlaceholder AndAlso s.PlaceholderKind <> PpPlaceholderType.ppPlaceholderDate AndAlso
                       s.PlaceholderKind <> PpPlaceholderType.ppPlaceholderFooter AndAlso s.PlaceholderKind <> PpPlaceholderType.ppPlaceholderSlideNumber Then
                        Shapes.AddCopy(s).TextFrame.DeleteText()
                    End If
                Next
            End If
            NotesPage = New SlideRange()
            NotesPage.List.Add(New Slide(pres, Nothing, True))
        End Sub

        Public ReadOnly Property SlideID As Integer
        Public ReadOnly Property NotesPage As SlideRange
        Public ReadOnly Property SlideShowTransition As New SlideShowTransition
        Public ReadOnly Property TimeLine As New TimeLine
        Public ReadOnly Property Hyperlinks As New Hyperlinks
        Public ReadOnly Property Comments As New Comments

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Pres.Slides.List.IndexOf(DirectCast(Me, Slide)) + 1
            End Get
        End Property
        Public ReadOnly Property SlideNumber As Integer
            Get
                Return SlideIndex + Pres.PageSetup.FirstSlideNumber - 1
            End Get
        End Property
        Public ReadOnly Property sectionIndex As Integer
            Get
                Return Pres.SectionProperties.SectionOf(SlideIndex)
            End Get
        End Property

        Friend WriteOnly Property CustomLayoutSet As CustomLayout
            Set(ByVal value As CustomLayout)
                _layout = value
            End Set
        End Property

        Public Property CustomLayout As CustomLayout
            Get
                Return _layout
            End Get
            Set(ByVal value As CustomLayout)
                _layout = value
                Pres.Changed()
            End Set
        End Property

        Public Property Layout As PpSlideLayout
            Get
                If LayoutValue <> PpSlideLayout.ppLayoutCustom Then Return LayoutValue
                ' With no stored value, only the first two layouts map to a layout type, and every
                ' other layout gives ppLayoutCustom. PowerPoint reports the type of whichever
                ' built-in layout the slide uses.
                If _layout IsNot Nothing AndAlso _layout.Index = 1 Then Return PpSlideLayout.ppLayoutTitle
                If _layout IsNot Nothing AndAlso _layout.Index = 2 Then Return PpSlideLayout.ppLayoutObject
                Return PpSlideLayout.ppLayoutCustom
            End Get
            Set(ByVal value As PpSlideLayout)
                LayoutValue = value
            End Set
        End Property

        Public ReadOnly Property Design As Design
            Get
                Return If(_layout IsNot Nothing AndAlso _layout.Design IsNot Nothing, _layout.Design, Pres.Designs(1))
            End Get
        End Property

        Public ReadOnly Property Master As Master
            Get
                Return Design.SlideMaster
            End Get
        End Property

        Public ReadOnly Property ThemeColorScheme As ThemeColorScheme
            Get
                Return Master.Theme.ThemeColorScheme
            End Get
        End Property

        Public Sub Delete()
            Pres.Slides.Remove(DirectCast(Me, Slide))
        End Sub

        Public Function Duplicate() As SlideRange
            Dim copy As Slide = CopyTo(Pres)
            Pres.Slides.List.Insert(SlideIndex, copy)
            Pres.Changed()
            Dim r As New SlideRange
            r.List.Add(copy)
            Return r
        End Function

        Public Sub MoveTo(ByVal toPos As Integer)
            Pres.Slides.List.Remove(DirectCast(Me, Slide))
            Pres.Slides.List.Insert(toPos - 1, DirectCast(Me, Slide))
            Pres.Changed()
        End Sub

        ''' <summary>
        ''' Copy has an empty body in this stub and puts nothing on the clipboard. PowerPoint copies
        ''' the slide to the clipboard.
        ''' </summary>
        Public Sub Copy()
        End Sub

        Friend Function CopyTo(ByVal target As Presentation) As Slide
            Dim layout As CustomLayout = _layout
            If target IsNot Pres Then
                Dim idx As Integer = If(_layout Is Nothing, 2, _layout.Index)
                layout = target.SlideMaster.CustomLayouts(Math.Max(1, Math.Min(idx, target.SlideMaster.CustomLayouts.Count)))
            End If
            Dim s As New Slide(target, Nothing)
            s.CustomLayoutSet = layout
            s.Name = Name
            s.LayoutValue = LayoutValue
            For Each sh As Shape In Shapes.List
                s.Shapes.AddCopy(sh)
            Next
            s.Background.CopyFrom(Background)
            s.FollowMasterBackground = FollowMasterBackground
            Tags.CopyTo(s.Tags)
            s.SlideShowTransition.CopyFrom(SlideShowTransition)
            Return s
        End Function
    End Class

    Public Class SlideRange
        Inherits PpCollection(Of Slide)
        Friend Function Items() As List(Of Slide)
            Return New List(Of Slide)(List)
        End Function
        Private Function First() As Slide
            If List.Count = 0 Then Throw New COMException("SlideRange : the range is empty.", &H80048240)
            Return List(0)
        End Function
        Public ReadOnly Property Shapes As Shapes
            Get
                Return First().Shapes
            End Get
        End Property
        Public ReadOnly Property SlideIndex As Integer
            Get
                Return First().SlideIndex
            End Get
        End Property
        Public ReadOnly Property SlideNumber As Integer
            Get
                Return First().SlideNumber
            End Get
        End Property
        Public ReadOnly Property SlideID As Integer
            Get
                Return First().SlideID
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return First().Name
            End Get
        End Property
        Public ReadOnly Property CustomLayout As CustomLayout
            Get
                Return First().CustomLayout
            End Get
        End Property
        Public ReadOnly Property Background As Background
            Get
                Return First().Background
            End Get
        End Property
        Public ReadOnly Property SlideShowTransition As SlideShowTransition
            Get
                Return First().SlideShowTransition
            End Get
        End Property
        Public ReadOnly Property Design As Design
            Get
                Return First().Design
            End Get
        End Property
        Public ReadOnly Property Tags As Tags
            Get
                Return First().Tags
            End Get
        End Property
        Public Sub Delete()
            For Each s As Slide In Items()
                s.Delete()
            Next
        End Sub
        ''' <summary>
        ''' Select has an empty body here, so selecting a range changes nothing, not even the
        ''' window's Selection. PowerPoint selects the slides of the range.
        ''' </summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class DocumentWindow
        Friend Sub New(ByVal pres As Presentation)
            Me.Presentation = pres
            View = New View(Me)
            Selection = New Selection(Me)
            Panes = New Panes(Me)
        End Sub
        Public ReadOnly Property Presentation As Presentation
        Public ReadOnly Property View As View
        Public ReadOnly Property Selection As Selection
        Public ReadOnly Property Panes As Panes
        Public Property WindowState As PpWindowState = PpWindowState.ppWindowNormal
        Public Property ViewType As PpViewType = PpViewType.ppViewNormal
        Public Property SplitHorizontal As Integer = 75
        Public Property SplitVertical As Integer = 15
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single = 720
        Public Property Height As Single = 540
        Public ReadOnly Property Caption As String
            Get
                Return Presentation.Name
            End Get
        End Property
        Public ReadOnly Property Active As MsoTriState
            Get
                Return If(Presentation.App.Active Is Me, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property
        Public ReadOnly Property ActivePane As Pane
            Get
                ' This always returns the slide pane, because the stub gives every window three
                ' panes. PowerPoint returns the pane that currently has focus.
                Return Panes(If(Panes.Count >= 2, 2, 1))
            End Get
        End Property
        Public Sub Activate()
            Presentation.App.CheckAlive()
            Presentation.App.Active = Me
        End Sub
        Public Sub Close()
            Presentation.OwnWindows.Remove(Me)
            Presentation.App.AllWindows.Remove(Me)
            If Presentation.App.Active Is Me Then
                Presentation.App.Active = If(Presentation.App.AllWindows.Count > 0, Presentation.App.AllWindows(Presentation.App.AllWindows.Count - 1), Nothing)
            End If
            If Presentation.OwnWindows.Count = 0 Then Presentation.Close()
        End Sub
    End Class

    Public Class Panes
        Inherits PpCollection(Of Pane)
        Friend Sub New(ByVal window As DocumentWindow)
            List.Add(New Pane(window, PpViewType.ppViewThumbnails))
            List.Add(New Pane(window, PpViewType.ppViewSlide))
            List.Add(New Pane(window, PpViewType.ppViewNotesPage))
        End Sub
    End Class

    Public Class Pane
        Private ReadOnly _window As DocumentWindow
        Private ReadOnly _type As PpViewType
        Friend Sub New(ByVal window As DocumentWindow, ByVal type As PpViewType)
            _window = window
            _type = type
        End Sub
        ''' <summary>In the normal view, the pane's own kind; in any other view, the window's view.</summary>
        Public ReadOnly Property ViewType As PpViewType
            Get
                If _window.ViewType <> PpViewType.ppViewNormal Then Return _window.ViewType
                Return _type
            End Get
        End Property
        ''' <summary>
        ''' Activate has an empty body in this stub, so ActivePane stays the same. In PowerPoint,
        ''' this call makes the pane the active one.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class View
        Private ReadOnly _window As DocumentWindow
        Friend CurrentIndex As Integer = 1
        Friend Sub New(ByVal window As DocumentWindow)
            _window = window
        End Sub
        Public Property Zoom As Integer = 100
        Public Property ZoomToFit As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return _window.Presentation.PrintOptions
            End Get
        End Property
        Public ReadOnly Property Type As PpViewType
            Get
                Return _window.ViewType
            End Get
        End Property
        Public ReadOnly Property Slide As Object
            Get
                If _window.ViewType = PpViewType.ppViewSlideMaster Then Return _window.Presentation.SlideMaster
                Return _window.Presentation.Slides(Math.Min(CurrentIndex, _window.Presentation.Slides.Count))
            End Get
        End Property
        Public Sub GotoSlide(ByVal Index As Integer)
            CurrentIndex = Index
        End Sub
        ''' <summary>
        ''' Paste has an empty body here, so nothing from a Copy call ever reaches the view.
        ''' PowerPoint inserts the clipboard contents into the view.
        ''' </summary>
        Public Sub Paste()
        End Sub
    End Class

    ''' <summary>The selection of a window: the slides or shapes the callers last selected.</summary>
    Public Class Selection
        Private ReadOnly _window As DocumentWindow
        Friend Shapes As New List(Of Shape)
        Friend TextSel As TextRange
        Friend Sub New(ByVal window As DocumentWindow)
            _window = window
        End Sub
        Public ReadOnly Property Type As PpSelectionType
            Get
                If TextSel IsNot Nothing Then Return PpSelectionType.ppSelectionText
                If Shapes.Count > 0 Then Return PpSelectionType.ppSelectionShapes
                If _window.Presentation.Slides.Count > 0 Then Return PpSelectionType.ppSelectionSlides
                Return PpSelectionType.ppSelectionNone
            End Get
        End Property
        Public ReadOnly Property SlideRange As SlideRange
            Get
                Dim r As New SlideRange
                If _window.Presentation.Slides.Count > 0 Then r.List.Add(_window.Presentation.Slides(Math.Min(_window.View.CurrentIndex, _window.Presentation.Slides.Count)))
                Return r
            End Get
        End Property
        Public ReadOnly Property ShapeRange As ShapeRange
            Get
                Return New ShapeRange(Shapes)
            End Get
        End Property
        Public ReadOnly Property TextRange As TextRange
            Get
                If TextSel Is Nothing Then Throw New COMException("Selection.TextRange : Nothing appropriate is currently selected.", &H80048240)
                Return TextSel
            End Get
        End Property
        Public Sub Unselect()
            Shapes.Clear()
            TextSel = Nothing
        End Sub
    End Class

End Namespace
