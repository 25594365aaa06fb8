' Stand-in for Microsoft Office (PowerPoint object model): not the real product; only the members this project calls.
' Shapes of a slide, layout or master: placeholders, auto shapes, text boxes, WordArt, pictures,
' tables, charts, SmartArt, media and OLE objects, groups; their text, fill, line, shadow, 3-D,
' action settings and animation.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    ''' <summary>
    ''' Shapes builds most of its shapes through NewShape, which takes the next Id from a counter
    ''' that starts at 2, names the shape with a base name and that Id minus one, appends it to the
    ''' list and reports a change to the presentation. AddCopy instead clones a shape with
    ''' CloneInto. List position serves as the z-order. Each Shape keeps its formats, text store,
    ''' table, chart or SmartArt as plain in-memory objects. ShapeRange.Group moves shapes from the
    ''' owner's list into a new group's member list, and Ungroup reinserts them where the group
    ''' stood and records the group for Regroup.
    ''' </summary>
    Public Enum MsoAnimEffect
        msoAnimEffectFly = 2
        msoAnimEffectWave = 111
    End Enum

    Public Enum MsoAnimAfterEffect
        msoAnimAfterEffectHide = 2
    End Enum


    Public Enum PpPlaceholderType
        ppPlaceholderMixed = -2
        ppPlaceholderTitle = 1
        ppPlaceholderBody = 2
        ppPlaceholderCenterTitle = 3
        ppPlaceholderSubtitle = 4
        ppPlaceholderObject = 7
        ppPlaceholderChart = 8
        ppPlaceholderTable = 12
        ppPlaceholderDate = 16
        ppPlaceholderSlideNumber = 13
        ppPlaceholderFooter = 15
        ppPlaceholderPicture = 18
    End Enum

    Public Class Shapes
        Inherits PpCollection(Of Shape)
        Friend ReadOnly Host As SlideBase
        Private _nextId As Integer = 2

        Friend Sub New(ByVal host As SlideBase)
            Me.Host = host
        End Sub

        Friend Function NewShape(ByVal type As MsoShapeType, ByVal baseName As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
            Dim s As New Shape(Me, type) With {.Left = left, .Top = top, .Width = width, .Height = height}
            s.Id = _nextId
            s.Name = baseName & " " & (_nextId - 1)
            _nextId += 1
            List.Add(s)
            If Host IsNot Nothing AndAlso Host.Pres IsNot Nothing Then Host.Pres.Changed()
            Return s
        End Function

        Friend Function AddPlaceholder(ByVal kind As PpPlaceholderType, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
            Dim baseName As String
            Select Case kind
                Case PpPlaceholderType.ppPlaceholderTitle, PpPlaceholderType.ppPlaceholderCenterTitle : baseName = "Titre"
                Case PpPlaceholderType.ppPlaceholderSubtitle : baseName = "Sous-titre"
                Case PpPlaceholderType.ppPlaceholderDate : baseName = "Espace réservé de la date"
                Case PpPlaceholderType.ppPlaceholderFooter : baseName = "Espace réservé du pied de page"
                Case PpPlaceholderType.ppPlaceholderSlideNumber : baseName = "Espace réservé du numéro de diapositive"
                Case Else : baseName = "Espace réservé du contenu"
            End Select
            Dim s As Shape = NewShape(MsoShapeType.msoPlaceholder, baseName, left, top, width, height)
            s.PlaceholderKind = kind
            s.HasFrame = True
            ' The sample text a master or layout placeholder shows (one paragraph per outline level).
            If kind = PpPlaceholderType.ppPlaceholderTitle OrElse kind = PpPlaceholderType.ppPlaceholderCenterTitle Then
                s.Store.SetText("Modifiez le style du titre")
            ElseIf kind = PpPlaceholderType.ppPlaceholderBody OrElse kind = PpPlaceholderType.ppPlaceholderObject Then
                s.Store.SetText(TextStore.OutlineSample)
                For i As Integer = 0 To 4
                    s.Store.Paras(i).IndentLevel = i + 1
                Next
            ElseIf kind = PpPlaceholderType.ppPlaceholderSubtitle Then
                s.Store.SetText("Modifiez le style des sous-titres du masque")
            End If
            Return s
        End Function

        Friend Function AddCopy(ByVal source As Shape) As Shape
            Dim s As Shape = source.CloneInto(Me)
            s.Id = _nextId
            _nextId += 1
            List.Add(s)
            Return s
        End Function

        Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim s As Shape = NewShape(MsoShapeType.msoAutoShape, AutoShapeName(Type), Left, Top, Width, Height)
            s.AutoShapeTypeValue = Type
            s.HasFrame = True
            s.Fill.Visible = MsoTriState.msoTrue
            s.Fill.ForeColor.RGB = 12419407
            Return s
        End Function

        Private Shared Function AutoShapeName(ByVal Type As MsoAutoShapeType) As String
            Select Case Type
                Case MsoAutoShapeType.msoShapeRectangle : Return "Rectangle"
                Case MsoAutoShapeType.msoShapeIsoscelesTriangle : Return "Triangle isocèle"
                Case Else : Return "Forme"
            End Select
        End Function

        ''' <summary>
        ''' Orientation is ignored here, whereas PowerPoint sets the text box's text orientation
        ''' from it.
        ''' </summary>
        Public Function AddTextbox(ByVal Orientation As Integer, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim s As Shape = NewShape(MsoShapeType.msoTextBox, "ZoneTexte", Left, Top, Width, Height)
            s.HasFrame = True
            Return s
        End Function

        Public Function AddPicture(ByVal FileName As String, ByVal LinkToFile As MsoTriState, ByVal SaveWithDocument As MsoTriState, ByVal Left As Single, ByVal Top As Single, Optional ByVal Width As Single = -1, Optional ByVal Height As Single = -1) As Shape
            If Not IO.File.Exists(FileName) Then Throw New COMException("Shapes.AddPicture : The specified file wasn't found.", &H80004005)
            ' A Width or Height left at -1 becomes 200 or 150 points here, whereas PowerPoint uses
            ' the picture's own size for a side given as -1.
            Dim s As Shape = NewShape(If(LinkToFile = MsoTriState.msoTrue AndAlso SaveWithDocument = MsoTriState.msoFalse, MsoShapeType.msoLinkedPicture, MsoShapeType.msoPicture), "Image", Left, Top, If(Width < 0, 200, Width), If(Height < 0, 150, Height))
            s.SourceFile = FileName
            Return s
        End Function

        Public Function AddOLEObject(Optional ByVal Left As Single = 0, Optional ByVal Top As Single = 0, Optional ByVal Width As Single = -1, Optional ByVal Height As Single = -1, Optional ByVal ClassName As String = "", Optional ByVal FileName As String = "", Optional ByVal DisplayAsIcon As MsoTriState = MsoTriState.msoFalse, Optional ByVal IconFileName As String = "", Optional ByVal IconIndex As Integer = 0, Optional ByVal IconLabel As String = "", Optional ByVal Link As MsoTriState = MsoTriState.msoFalse) As Shape
            ' DisplayAsIcon and the icon arguments are ignored here, whereas PowerPoint shows the
            ' object as an icon when DisplayAsIcon is msoTrue.
            Dim s As Shape = NewShape(If(Link = MsoTriState.msoTrue, MsoShapeType.msoLinkedOLEObject, MsoShapeType.msoEmbeddedOLEObject), "Objet", Left, Top, If(Width < 0, 200, Width), If(Height < 0, 150, Height))
            s.OLEFormat.ProgID = ClassName
            s.SourceFile = FileName
            Return s
        End Function

        Public Function AddTable(ByVal NumRows As Integer, ByVal NumColumns As Integer, Optional ByVal Left As Single = 36, Optional ByVal Top As Single = 126, Optional ByVal Width As Single = 648, Optional ByVal Height As Single = 100) As Shape
            Dim s As Shape = NewShape(MsoShapeType.msoTable, "Tableau", Left, Top, Width, Height)
            s.TableValue = New Table(NumRows, NumColumns, Width / NumColumns)
            Return s
        End Function

        Public Function Range(Optional ByVal Index As Object = Nothing) As ShapeRange
            Dim l As New List(Of Shape)
            If Index Is Nothing Then
                l.AddRange(List)
            ElseIf TypeOf Index Is Array Then
                For Each i As Object In DirectCast(Index, Array)
                    l.Add(Item(i))
                Next
            Else
                l.Add(Item(Index))
            End If
            Return New ShapeRange(l)
        End Function

        Public ReadOnly Property Placeholders As Placeholders
            Get
                Dim p As New Placeholders
                p.List.AddRange(List.Where(Function(s) s.Type = MsoShapeType.msoPlaceholder))
                Return p
            End Get
        End Property

        Public ReadOnly Property HasTitle As MsoTriState
            Get
                Return If(FindTitle() IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Title As Shape
            Get
                Dim t As Shape = FindTitle()
                If t Is Nothing Then Throw New COMException("Shapes.Title : Object does not exist.", &H80048240)
                Return t
            End Get
        End Property

        Private Function FindTitle() As Shape
            Return List.FirstOrDefault(Function(s) s.Type = MsoShapeType.msoPlaceholder AndAlso (s.PlaceholderKind = PpPlaceholderType.ppPlaceholderTitle OrElse s.PlaceholderKind = PpPlaceholderType.ppPlaceholderCenterTitle))
        End Function

        Public Sub SelectAll()
            Dim w As DocumentWindow = Host.Pres.App.Active
            If w IsNot Nothing Then w.Selection.Shapes = New List(Of Shape)(List)
        End Sub

        ''' <summary>
        ''' This adds nothing and returns an empty range, whereas PowerPoint pastes the clipboard
        ''' contents onto the slide and returns them as a range.
        ''' </summary>
        Public Function Paste() As ShapeRange
            Return New ShapeRange(New List(Of Shape))
        End Function

        Friend Sub Remove(ByVal s As Shape)
            List.Remove(s)
            If Host IsNot Nothing AndAlso Host.Pres IsNot Nothing Then Host.Pres.Changed()
        End Sub
    End Class

    Public Class Placeholders
        Inherits PpCollection(Of Shape)
    End Class

    Public Class PlaceholderFormat
        Private ReadOnly _shape As Shape
        Friend Sub New(ByVal shape As Shape)
            _shape = shape
        End Sub
        Public ReadOnly Property Type As PpPlaceholderType
            Get
                If _shape.Type <> MsoShapeType.msoPlaceholder Then Throw New COMException("This shape is not a placeholder.", &H80048240)
                Return _shape.PlaceholderKind
            End Get
        End Property
    End Class

    Public Class Shape
        Friend ReadOnly Owner As Shapes
        Friend TypeValue As MsoShapeType
        Friend PlaceholderKind As PpPlaceholderType
        Friend AutoShapeTypeValue As MsoAutoShapeType = MsoAutoShapeType.msoShapeRectangle
        Friend HasFrame As Boolean
        Friend Store As New TextStore
        Friend TableValue As Table
        Friend ChartValue As Chart
        Friend SmartArtValue As SmartArt
        Friend MediaTypeValue As PpMediaType = PpMediaType.ppMediaTypeOther
        Friend SourceFile As String = ""
        Friend Group As List(Of Shape)

        Friend Sub New(ByVal owner As Shapes, ByVal type As MsoShapeType)
            Me.Owner = owner
            TypeValue = type
        End Sub

        Public Property Name As String
        Public Property Id As Integer
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Public Property Rotation As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Title As String = ""
        Public Property ShapeStyle As MsoShapeStyleIndex = MsoShapeStyleIndex.msoShapeStyleNotAPreset
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Shadow As New ShadowFormat
        Public ReadOnly Property ThreeD As New ThreeDFormat
        Public ReadOnly Property TextEffect As New TextEffectFormat(Me)
        Public ReadOnly Property PictureFormat As New PictureFormat
        Public ReadOnly Property Tags As New Tags
        Public ReadOnly Property AnimationSettings As New AnimationSettings
        Public ReadOnly Property OLEFormat As New OLEFormat
        Public ReadOnly Property MediaFormat As New MediaFormat
        Public ReadOnly Property Adjustments As New Adjustments
        ' The group this shape was taken out of by Ungroup, for Regroup.
        Friend FormerGroup As Shape

        ''' <summary>
        ''' On a shape that is not a group this returns an empty range, whereas PowerPoint raises an
        ''' error.
        ''' </summary>
        Public Function Ungroup() As ShapeRange
            Return New ShapeRange(New List(Of Shape) From {Me}).Ungroup()
        End Function
        Private _actions As ActionSettings

        Public ReadOnly Property ActionSettings As ActionSettings
            Get
                If _actions Is Nothing Then _actions = New ActionSettings
                Return _actions
            End Get
        End Property

        Public ReadOnly Property Type As MsoShapeType
            Get
                Return TypeValue
            End Get
        End Property

        Public Property AutoShapeType As MsoAutoShapeType
            Get
                Return If(TypeValue = MsoShapeType.msoAutoShape OrElse TypeValue = MsoShapeType.msoPlaceholder OrElse TypeValue = MsoShapeType.msoTextBox, AutoShapeTypeValue, CType(-2, MsoAutoShapeType))
            End Get
            Set(ByVal value As MsoAutoShapeType)
                AutoShapeTypeValue = value
            End Set
        End Property

        Public ReadOnly Property MediaType As PpMediaType
            Get
                Return MediaTypeValue
            End Get
        End Property

        Public ReadOnly Property PlaceholderFormat As PlaceholderFormat
            Get
                Return New PlaceholderFormat(Me)
            End Get
        End Property

        Public ReadOnly Property HasTextFrame As MsoTriState
            Get
                Return If(HasFrame, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property TextFrame As TextFrame
            Get
                If Not HasFrame Then Throw New COMException("This type of shape cannot have a text frame.", &H80048240)
                Return New TextFrame(Store, Me)
            End Get
        End Property

        Public ReadOnly Property TextFrame2 As TextFrame2
            Get
                If Not HasFrame Then Throw New COMException("This type of shape cannot have a text frame.", &H80048240)
                Return New TextFrame2(Store)
            End Get
        End Property

        Public ReadOnly Property HasTable As MsoTriState
            Get
                Return If(TableValue IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Table As Table
            Get
                If TableValue Is Nothing Then Throw New COMException("This shape does not have a table.", &H80048240)
                Return TableValue
            End Get
        End Property

        Public ReadOnly Property HasChart As MsoTriState
            Get
                Return If(ChartValue IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property Chart As Chart
            Get
                If ChartValue Is Nothing Then Throw New COMException("This shape does not have a chart.", &H80048240)
                Return ChartValue
            End Get
        End Property

        Public ReadOnly Property HasSmartArt As MsoTriState
            Get
                Return If(SmartArtValue IsNot Nothing, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public ReadOnly Property SmartArt As SmartArt
            Get
                If SmartArtValue Is Nothing Then Throw New COMException("This shape does not have a SmartArt.", &H80048240)
                Return SmartArtValue
            End Get
        End Property

        Public ReadOnly Property GroupItems As GroupShapes
            Get
                If Group Is Nothing Then Throw New COMException("This member can only be accessed for a group.", &H80048240)
                Dim g As New GroupShapes
                g.List.AddRange(Group)
                Return g
            End Get
        End Property

        Public ReadOnly Property ZOrderPosition As Integer
            Get
                Return Owner.List.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Owner.Host
            End Get
        End Property

        Public ReadOnly Property Application As _Application
            Get
                Return Owner.Host.Pres.App
            End Get
        End Property

        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            Dim w As DocumentWindow = Owner.Host.Pres.App.Active
            If w Is Nothing Then Return
            If Replace <> MsoTriState.msoFalse Then w.Selection.Shapes.Clear()
            w.Selection.Shapes.Add(Me)
        End Sub

        Public Sub Delete()
            Owner.Remove(Me)
        End Sub

        Public Function Duplicate() As ShapeRange
            Dim c As Shape = Owner.AddCopy(Me)
            c.Left += 10
            c.Top += 10
            Return New ShapeRange(New List(Of Shape) From {c})
        End Function

        ''' <summary>
        ''' Does nothing here, whereas PowerPoint puts the shape on the clipboard.
        ''' </summary>
        Public Sub Copy()
        End Sub

        ''' <summary>
        ''' Does nothing here, whereas PowerPoint moves the shape to the clipboard and removes it
        ''' from the slide.
        ''' </summary>
        Public Sub Cut()
        End Sub

        ''' <summary>
        ''' Only multiplies the current height. RelativeToOriginalSize and fScale are ignored, so
        ''' the top edge stays put. PowerPoint can scale from the original size and keeps the middle
        ''' or bottom fixed when fScale asks for it.
        ''' </summary>
        Public Sub ScaleHeight(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            Height *= Factor
        End Sub

        ''' <summary>
        ''' As with ScaleHeight, both RelativeToOriginalSize and fScale are ignored, so the left
        ''' edge stays put whatever anchor PowerPoint would use.
        ''' </summary>
        Public Sub ScaleWidth(ByVal Factor As Single, ByVal RelativeToOriginalSize As MsoTriState, Optional ByVal fScale As MsoScaleFrom = MsoScaleFrom.msoScaleFromTopLeft)
            Width *= Factor
        End Sub

        Friend Function CloneInto(ByVal target As Shapes) As Shape
            Dim s As New Shape(target, TypeValue)
            s.Name = Name : s.Left = Left : s.Top = Top : s.Width = Width : s.Height = Height : s.Rotation = Rotation
            s.PlaceholderKind = PlaceholderKind : s.AutoShapeTypeValue = AutoShapeTypeValue : s.HasFrame = HasFrame
            s.Store = Store.Clone()
            s.Visible = Visible
            s.Fill.CopyFrom(Fill)
            s.Line.Visible = Line.Visible : s.Line.Weight = Line.Weight : s.Line.ForeColor.RGB = Line.ForeColor.RGB : s.Line.DashStyle = Line.DashStyle
            s.TableValue = If(TableValue Is Nothing, Nothing, TableValue.Clone())
            s.ChartValue = ChartValue
            s.SmartArtValue = SmartArtValue
            s.MediaTypeValue = MediaTypeValue
            s.SourceFile = SourceFile
            Tags.CopyTo(s.Tags)
            If Group IsNot Nothing Then
                s.Group = New List(Of Shape)
                For Each g As Shape In Group
                    Dim gc As Shape = g.CloneInto(target)
                    s.Group.Add(gc)
                Next
            End If
            Return s
        End Function
    End Class

    Public Class GroupShapes
        Inherits PpCollection(Of Shape)
        Public Function Range(ByVal Index As Object) As ShapeRange
            Dim l As New List(Of Shape)
            If TypeOf Index Is Array Then
                For Each i As Object In DirectCast(Index, Array)
                    l.Add(Item(i))
                Next
            Else
                l.Add(Item(Index))
            End If
            Return New ShapeRange(l)
        End Function
    End Class

    ''' <summary>Several shapes at once: read from the first, Group/Ungroup/Delete on all.</summary>
    Public Class ShapeRange
        Inherits PpCollection(Of Shape)
        Friend Sub New(ByVal shapes As List(Of Shape))
            List.AddRange(shapes)
        End Sub
        Private Function First() As Shape
            If List.Count = 0 Then Throw New COMException("ShapeRange : the range is empty.", &H80048240)
            Return List(0)
        End Function
        Public ReadOnly Property Name As String
            Get
                Return First().Name
            End Get
        End Property
        Public ReadOnly Property Type As MsoShapeType
            Get
                Return First().Type
            End Get
        End Property
        Public ReadOnly Property TextFrame As TextFrame
            Get
                Return First().TextFrame
            End Get
        End Property
        Public ReadOnly Property Fill As FillFormat
            Get
                Return First().Fill
            End Get
        End Property
        Public ReadOnly Property Line As LineFormat
            Get
                Return First().Line
            End Get
        End Property
        Public ReadOnly Property ThreeD As ThreeDFormat
            Get
                Return First().ThreeD
            End Get
        End Property
        Public ReadOnly Property Shadow As ShadowFormat
            Get
                Return First().Shadow
            End Get
        End Property
        Public ReadOnly Property GroupItems As GroupShapes
            Get
                Return First().GroupItems
            End Get
        End Property
        Public Function Group() As Shape
            Dim owner As Shapes = First().Owner
            Dim left As Single = List.Min(Function(s) s.Left), top As Single = List.Min(Function(s) s.Top)
            Dim right As Single = List.Max(Function(s) s.Left + s.Width), bottom As Single = List.Max(Function(s) s.Top + s.Height)
            Dim g As Shape = owner.NewShape(MsoShapeType.msoGroup, "Groupe", left, top, right - left, bottom - top)
            g.Group = New List(Of Shape)
            For Each s As Shape In List
                owner.List.Remove(s)
                g.Group.Add(s)
            Next
            Return g
        End Function
        Public Function Ungroup() As ShapeRange
            Dim l As New List(Of Shape)
            For Each g As Shape In List
                If g.Group Is Nothing Then Continue For
                Dim at As Integer = g.Owner.List.IndexOf(g)
                g.Owner.List.Remove(g)
                For Each s As Shape In g.Group
                    s.FormerGroup = g
                    g.Owner.List.Insert(Math.Max(0, at), s)
                    at += 1
                    l.Add(s)
                Next
            Next
            Return New ShapeRange(l)
        End Function
        Public Sub Delete()
            For Each s As Shape In List.ToArray()
                s.Delete()
            Next
        End Sub
        ''' <summary>Groups again the shapes of the group they were ungrouped from, under its name.</summary>
        Public Function Regroup() As Shape
            Dim former As Shape = First().FormerGroup
            Dim members As New List(Of Shape)(List)
            If former IsNot Nothing Then
                For Each s As Shape In former.Group
                    If Not members.Contains(s) AndAlso s.Owner.List.Contains(s) Then members.Add(s)
                Next
            End If
            Dim g As Shape = New ShapeRange(members).Group()
            If former IsNot Nothing Then
                g.Name = former.Name
                former.Tags.CopyTo(g.Tags)
            End If
            Return g
        End Function
        Public ReadOnly Property Tags As Tags
            Get
                Return First().Tags
            End Get
        End Property
        Public Sub [Select](Optional ByVal Replace As MsoTriState = MsoTriState.msoTrue)
            For Each s As Shape In List
                s.Select(Replace)
                Replace = MsoTriState.msoFalse
            Next
        End Sub
    End Class

    Public Class FillFormat
        Private _rgb As Integer = 16777215
        Private _backRgb As Integer = 16777215
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Type As MsoFillType = MsoFillType.msoFillSolid
        Public Property Transparency As Single
        Public Property GradientColorType As MsoGradientColorType
        Public Property PresetGradientType As MsoPresetGradientType
        Public Property TextureName As String = ""
        Public Property PictureFile As String = ""
        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(Function() _rgb, Sub(v)
                                                            _rgb = v
                                                            Visible = MsoTriState.msoTrue
                                                        End Sub)
            End Get
        End Property
        Public ReadOnly Property BackColor As ColorFormat
            Get
                Return New ColorFormat(Function() _backRgb, Sub(v) _backRgb = v)
            End Get
        End Property
        Public Sub Solid()
            Type = MsoFillType.msoFillSolid
            Visible = MsoTriState.msoTrue
        End Sub
        Friend Sub CopyFrom(ByVal other As FillFormat)
            _rgb = other._rgb : _backRgb = other._backRgb : Visible = other.Visible : Type = other.Type
            Transparency = other.Transparency : GradientColorType = other.GradientColorType : PresetGradientType = other.PresetGradientType
            TextureName = other.TextureName : PictureFile = other.PictureFile
        End Sub
    End Class

    Public Class LineFormat
        Private _rgb As Integer = 0
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Weight As Single = 0.75
        Public Property DashStyle As MsoLineDashStyle = CType(1, MsoLineDashStyle)
        Public Property Style As Integer = 1
        Public Property Transparency As Single
        Public ReadOnly Property ForeColor As ColorFormat
            Get
                Return New ColorFormat(Function() _rgb, Sub(v)
                                                            _rgb = v
                                                            Visible = MsoTriState.msoTrue
                                                        End Sub)
            End Get
        End Property
    End Class

    Public Class ShadowFormat
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Style As MsoShadowStyle = MsoShadowStyle.msoShadowStyleMixed
        Public Property Type As Integer
        Public Property OffsetX As Single
        Public Property OffsetY As Single
        Public Property Size As Single = 100
        Public Property Transparency As Single
        Public ReadOnly Property ForeColor As New ColorFormat
    End Class

    Public Class ThreeDFormat
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property Depth As Single
        Public Property BevelTopType As Integer = 1
        Public Property PresetLighting As MsoLightRigType
        Public Property PresetMaterial As Integer
        Public Property RotationX As Single
        Public Property RotationY As Single
        Public Property RotationZ As Single
        Public ReadOnly Property PresetCamera As MsoPresetCamera
    End Class

    Public Class TextEffectFormat
        Private ReadOnly _shape As Shape
        Friend Sub New(ByVal shape As Shape)
            _shape = shape
        End Sub
        Public Property PresetTextEffect As MsoPresetTextEffect
        Public Property PresetShape As MsoPresetTextEffectShape
        Public Property FontName As String = "Calibri"
        Public Property FontSize As Single = 36
        Public Property FontBold As MsoTriState = MsoTriState.msoFalse
        Public Property FontItalic As MsoTriState = MsoTriState.msoFalse
        Public Property Text As String
            Get
                Return _shape.Store.Text
            End Get
            Set(ByVal value As String)
                _shape.Store.SetText(value)
            End Set
        End Property
    End Class

    Public Class PictureFormat
        Public Property ColorType As MsoPictureColorType = MsoPictureColorType.msoPictureAutomatic
        Public Property Brightness As Single = 0.5
        Public Property Contrast As Single = 0.5
        Public Property CropTop As Single
        Public Property TransparencyColor As Integer
        Public ReadOnly Property Crop As New Crop
    End Class

    Public Class Crop
        Public Property PictureWidth As Single
        Public Property PictureHeight As Single
    End Class

    Public Class Adjustments
        Private ReadOnly _values As New Dictionary(Of Integer, Single)
        ''' <summary>
        ''' Always 8 here, whereas PowerPoint's count depends on the AutoShape type. An index never
        ''' set reads 0.25 rather than the shape's own adjustment value.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return 8
            End Get
        End Property
        Default Public Property Item(ByVal Index As Integer) As Single
            Get
                Dim v As Single
                If _values.TryGetValue(Index, v) Then Return v
                Return 0.25
            End Get
            Set(ByVal value As Single)
                _values(Index) = value
            End Set
        End Property
    End Class

    Public Class OLEFormat
        Public Property ProgID As String = ""
        ''' <summary>
        ''' Does nothing here, whereas PowerPoint activates the OLE object in its server
        ''' application.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class MediaFormat
        Public Property Volume As Single = 0.5
        Public Property StartPoint As Integer
        Public Property EndPoint As Integer
        ''' <summary>
        ''' Fixed at 10000 here, whereas PowerPoint gives the media's actual length in milliseconds.
        ''' </summary>
        Public ReadOnly Property Length As Integer
            Get
                Return 10000
            End Get
        End Property
    End Class

    Public Class Table
        Friend ReadOnly CellStore As List(Of List(Of Cell))
        Friend ReadOnly Widths As List(Of Single)
        Friend Sub New(ByVal rows As Integer, ByVal cols As Integer, ByVal width As Single)
            CellStore = New List(Of List(Of Cell))
            Widths = New List(Of Single)
            For c As Integer = 1 To cols
                Widths.Add(width)
            Next
            For r As Integer = 1 To rows
                Dim row As New List(Of Cell)
                For c As Integer = 1 To cols
                    row.Add(New Cell)
                Next
                CellStore.Add(row)
            Next
        End Sub
        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Cell
            Return CellStore(Row - 1)(Column - 1)
        End Function
        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property
        Public Property FirstRow As Boolean = True
        Public Property HorizBanding As Boolean = True
        Public ReadOnly Property Style As New TableStyle
        Friend Function Clone() As Table
            Dim t As New Table(0, 0, 0)
            t.Widths.AddRange(Widths)
            For Each row As List(Of Cell) In CellStore
                Dim nr As New List(Of Cell)
                For Each c As Cell In row
                    nr.Add(c.Clone())
                Next
                t.CellStore.Add(nr)
            Next
            Return t
        End Function
    End Class

    Public Class TableStyle
        Public Property Id As String = "{5C22544A-7EE6-4342-B048-85BDC9FD1C3A}"
        ''' <summary>
        ''' Returns the style id itself, whereas PowerPoint gives the style's display name.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return Id
            End Get
        End Property
    End Class

    Public Class Cell
        Friend Store As New TextStore
        Friend Cell_Shape As Shape
        Public ReadOnly Property Shape As Shape
            Get
                If Cell_Shape Is Nothing Then
                    Cell_Shape = New Shape(Nothing, MsoShapeType.msoAutoShape) With {.HasFrame = True}
                    Cell_Shape.Store = Store
                End If
                Return Cell_Shape
            End Get
        End Property
        Public Property Selected As Boolean
        ''' <summary>
        ''' Does nothing here, whereas PowerPoint merges the cells from this one to MergeTo into a
        ''' single cell.
        ''' </summary>
        Public Sub Merge(ByVal MergeTo As Cell)
        End Sub
        Public Sub [Select]()
        End Sub
        Friend Function Clone() As Cell
            Dim c As New Cell
            c.Store = Store.Clone()
            If Cell_Shape IsNot Nothing Then c.Shape.Fill.CopyFrom(Cell_Shape.Fill)
            Return c
        End Function
    End Class

    Public Class Rows
        Inherits PpCollection(Of Row)
        Private ReadOnly _table As Table
        Friend Sub New(ByVal table As Table)
            _table = table
            For i As Integer = 1 To table.CellStore.Count
                List.Add(New Row(table, i))
            Next
        End Sub
        Public Function Add(Optional ByVal BeforeRow As Integer = -1) As Row
            Dim nr As New List(Of Cell)
            For c As Integer = 1 To _table.Widths.Count
                nr.Add(New Cell)
            Next
            If BeforeRow < 1 OrElse BeforeRow > _table.CellStore.Count Then
                _table.CellStore.Add(nr)
                Return New Row(_table, _table.CellStore.Count)
            End If
            _table.CellStore.Insert(BeforeRow - 1, nr)
            Return New Row(_table, BeforeRow)
        End Function
    End Class

    Public Class Row
        Private ReadOnly _table As Table
        Private ReadOnly _index As Integer
        Friend Sub New(ByVal table As Table, ByVal index As Integer)
            _table = table
            _index = index
        End Sub
        Public ReadOnly Property Cells As CellRange
            Get
                Dim r As New CellRange
                r.List.AddRange(_table.CellStore(_index - 1))
                Return r
            End Get
        End Property
        ''' <summary>
        ''' The height is kept on this Row object only, and each read of Table.Rows builds new Row
        ''' objects, so a set height is lost. In PowerPoint setting it resizes the row.
        ''' </summary>
        Public Property Height As Single = 37
        Public Sub Delete()
            _table.CellStore.RemoveAt(_index - 1)
        End Sub
    End Class

    Public Class Columns
        Inherits PpCollection(Of Column)
        Private ReadOnly _table As Table
        Friend Sub New(ByVal table As Table)
            _table = table
            For i As Integer = 1 To table.Widths.Count
                List.Add(New Column(table, i))
            Next
        End Sub
        Public Function Add(Optional ByVal BeforeColumn As Integer = -1) As Column
            Dim at As Integer = If(BeforeColumn < 1 OrElse BeforeColumn > _table.Widths.Count, _table.Widths.Count + 1, BeforeColumn)
            _table.Widths.Insert(at - 1, If(_table.Widths.Count > 0, _table.Widths(0), 100))
            For Each row As List(Of Cell) In _table.CellStore
                row.Insert(at - 1, New Cell)
            Next
            Return New Column(_table, at)
        End Function
    End Class

    Public Class Column
        Private ReadOnly _table As Table
        Private ReadOnly _index As Integer
        Friend Sub New(ByVal table As Table, ByVal index As Integer)
            _table = table
            _index = index
        End Sub
        Public Property Width As Single
            Get
                Return _table.Widths(_index - 1)
            End Get
            Set(ByVal value As Single)
                _table.Widths(_index - 1) = value
            End Set
        End Property
        Public ReadOnly Property Cells As CellRange
            Get
                Dim r As New CellRange
                For Each row As List(Of Cell) In _table.CellStore
                    r.List.Add(row(_index - 1))
                Next
                Return r
            End Get
        End Property
        Public Sub Delete()
            _table.Widths.RemoveAt(_index - 1)
            For Each row As List(Of Cell) In _table.CellStore
                row.RemoveAt(_index - 1)
            Next
        End Sub
    End Class

    Public Class CellRange
        Inherits PpCollection(Of Cell)
    End Class

    Public Class Chart
        ' The data series the chart shows (its data sheet's columns).
        Friend SeriesCount As Integer = 3
        Public Property ChartType As Integer
        Public Property HasTitle As Boolean
        Public Property HasLegend As Boolean = True
        Public Property ChartStyle As Object = 2
        Public ReadOnly Property ChartTitle As New ChartTitle
        Public ReadOnly Property Legend As New Legend
        Public ReadOnly Property ChartData As New ChartData
        Friend ReadOnly AxisTitles As New Dictionary(Of Integer, Boolean)
        Friend ReadOnly Axes_ As New Dictionary(Of Integer, Axis)
        ''' <summary>
        ''' AxisGroup is ignored, so primary and secondary axes of one type share one Axis here,
        ''' unlike in PowerPoint.
        ''' </summary>
        Public Function Axes(ByVal Type As Integer, Optional ByVal AxisGroup As Integer = 1) As Axis
            If Not Axes_.ContainsKey(Type) Then Axes_(Type) = New Axis
            Return Axes_(Type)
        End Function
    End Class

    Public Class ChartTitle
        ''' <summary>
        ''' Text and Caption are stored apart here, whereas in PowerPoint both read and write the
        ''' same title text.
        ''' </summary>
        Public Property Text As String = ""
        Public Property Caption As String = ""
    End Class

    Public Class Legend
        Public Property Position As Integer = -4152
        Public Property IncludeInLayout As Boolean = True
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public Property MajorTickMark As Integer = 3
        Public ReadOnly Property AxisTitle As New ChartTitle
    End Class

    Public Class ChartData
        Public Sub Activate()
        End Sub
        ''' <summary>
        ''' Always Nothing here, even after Activate, whereas PowerPoint returns the chart's Excel
        ''' workbook once its data is activated.
        ''' </summary>
        Public ReadOnly Property Workbook As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Public Class SmartArt
        Friend LayoutId As String = "urn:microsoft.com/office/officeart/2005/8/layout/default"
        Friend ColorId As String = "urn:microsoft.com/office/officeart/2005/8/colors/accent1_2"
        Friend QuickStyleId As String = "urn:microsoft.com/office/officeart/2005/8/quickstyle/simple1"
        Public ReadOnly Property AllNodes As New SmartArtNodes
        ''' <summary>
        ''' Returns the same collection as AllNodes, whereas PowerPoint's Nodes holds only the
        ''' top-level nodes.
        ''' </summary>
        Public ReadOnly Property Nodes As SmartArtNodes
            Get
                Return AllNodes
            End Get
        End Property
        ''' <summary>The layout: set with its id (a string) or a SmartArtLayout; read as a SmartArtLayout.</summary>
        Public Property Layout As Object
            Get
                Return New SmartArtLayout(LayoutId)
            End Get
            Set(ByVal value As Object)
                LayoutId = IdOf(value)
            End Set
        End Property
        Public Property Color As Object
            Get
                Return New SmartArtLayout(ColorId)
            End Get
            Set(ByVal value As Object)
                ColorId = IdOf(value)
            End Set
        End Property
        Public Property QuickStyle As Object
            Get
                Return New SmartArtLayout(QuickStyleId)
            End Get
            Set(ByVal value As Object)
                QuickStyleId = IdOf(value)
            End Set
        End Property
        Public Property Reverse As MsoTriState = MsoTriState.msoFalse
        Private Shared Function IdOf(ByVal value As Object) As String
            If TypeOf value Is SmartArtLayout Then Return DirectCast(value, SmartArtLayout).Id
            Return CStr(value)
        End Function
        ''' <summary>The category a layout, colour or style id falls in, from the word its id ends with.</summary>
        Friend Shared Function CategoryOf(ByVal id As String) As String
            Dim last As String = id.Substring(id.LastIndexOf("/"c) + 1).ToLowerInvariant()
            For Each cat As String In {"hierarchy", "process", "cycle", "matrix", "pyramid", "relationship", "list", "accent", "colorful", "3d", "simple"}
                If last.StartsWith(cat) OrElse last.Contains(cat) Then Return If(cat = "3d", "3D", cat)
            Next
            If last.StartsWith("orgchart") Then Return "hierarchy"
            If last = "default" Then Return "list"
            Return "other"
        End Function
    End Class

    Public Class SmartArtLayout
        Public Sub New(ByVal id As String)
            Me.Id = id
        End Sub
        Public ReadOnly Property Id As String
        Public ReadOnly Property Category As String
            Get
                Return SmartArt.CategoryOf(Id)
            End Get
        End Property
    End Class

    Public Class SmartArtNodes
        Inherits PpCollection(Of SmartArtNode)
        Public Function Add() As SmartArtNode
            Dim n As New SmartArtNode(Me)
            List.Add(n)
            Return n
        End Function
    End Class

    Public Class SmartArtNode
        Private ReadOnly _owner As SmartArtNodes
        Friend ReadOnly Store As New TextStore
        Friend Sub New(ByVal owner As SmartArtNodes)
            _owner = owner
        End Sub
        Public Property Level As Integer = 1
        Public ReadOnly Property TextFrame2 As TextFrame2
            Get
                Return New TextFrame2(Store)
            End Get
        End Property
        Public Sub Delete()
            _owner.List.Remove(Me)
        End Sub
    End Class

    Public Class ActionSettings
        Private ReadOnly _items As ActionSetting() = {New ActionSetting, New ActionSetting}
        Default Public ReadOnly Property Item(ByVal Index As PpMouseActivation) As ActionSetting
            Get
                Return _items(CInt(Index) - 1)
            End Get
        End Property
    End Class

    Public Class ActionSetting
        Public Property Action As PpActionType = PpActionType.ppActionNone
        Public Property SlideShowName As String = ""
        Public Property Run As String = ""
        Public ReadOnly Property Hyperlink As New Hyperlink
        Public ReadOnly Property SoundEffect As New SoundEffect
    End Class

    Public Class Hyperlinks
        Inherits PpCollection(Of Hyperlink)
    End Class

    Public Class Hyperlink
        Public Property Address As String = ""
        Public Property SubAddress As String = ""
        Public Property ScreenTip As String = ""
        Public Property TextToDisplay As String = ""
        Public ReadOnly Property Type As MsoHyperlinkType
            Get
                Return MsoHyperlinkType.msoHyperlinkRange
            End Get
        End Property
        Public Sub Delete()
            Address = ""
            SubAddress = ""
        End Sub
    End Class

    Public Class SoundEffect
        Public Property Type As PpSoundEffectType = PpSoundEffectType.ppSoundNone
        Public Property Name As String = ""
        ''' <summary>
        ''' Does nothing here, whereas PowerPoint plays the sound.
        ''' </summary>
        Public Sub Play()
        End Sub
    End Class

    Public Class AnimationSettings
        Public Property EntryEffect As PpEntryEffect = PpEntryEffect.ppEffectNone
        Public Property AfterEffect As PpAfterEffect = PpAfterEffect.ppAfterEffectNothing
        Public Property TextLevelEffect As PpTextLevelEffect = PpTextLevelEffect.ppAnimateLevelNone
        Public Property TextUnitEffect As PpTextUnitEffect = PpTextUnitEffect.ppAnimateByParagraph
        Public Property AdvanceMode As Integer = 1
        Public Property AdvanceTime As Single
        Public Property AnimateBackground As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property SoundEffect As New SoundEffect
        Public Property AnimateTextInReverse As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property PlaySettings As New PlaySettings
    End Class

    Public Class PlaySettings
        Public Property PlayOnEntry As MsoTriState = MsoTriState.msoFalse
        Public Property StopAfterSlides As Integer
        Public Property LoopUntilStopped As MsoTriState = MsoTriState.msoFalse
    End Class

    Public Class SlideShowTransition
        Public Property EntryEffect As PpEntryEffect = PpEntryEffect.ppEffectNone
        Public Property Speed As Integer = 3
        Public Property Duration As Single = 1
        Public Property AdvanceOnClick As MsoTriState = MsoTriState.msoTrue
        Public Property AdvanceOnTime As MsoTriState = MsoTriState.msoFalse
        Public Property AdvanceTime As Single
        Public Property Hidden As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property SoundEffect As New SoundEffect
        Friend Sub CopyFrom(ByVal other As SlideShowTransition)
            EntryEffect = other.EntryEffect : Speed = other.Speed : Duration = other.Duration
            AdvanceOnClick = other.AdvanceOnClick : AdvanceOnTime = other.AdvanceOnTime : AdvanceTime = other.AdvanceTime : Hidden = other.Hidden
            SoundEffect.Type = other.SoundEffect.Type : SoundEffect.Name = other.SoundEffect.Name
        End Sub
    End Class

    Public Class TimeLine
        Public ReadOnly Property MainSequence As New Sequence
    End Class

    Public Class Sequence
        Inherits PpCollection(Of Effect)
        Public Function AddEffect(ByVal Shape As Shape, ByVal effectId As MsoAnimEffect) As Effect
            Dim e As New Effect(Me, Shape, effectId)
            List.Add(e)
            Return e
        End Function
        Friend Sub Remove(ByVal e As Effect)
            List.Remove(e)
        End Sub
    End Class

    Public Class Effect
        Private ReadOnly _seq As Sequence
        Friend Sub New(ByVal seq As Sequence, ByVal shape As Shape, ByVal type As MsoAnimEffect)
            _seq = seq
            Me.Shape = shape
            EffectType = type
        End Sub
        Public Property Shape As Shape
        Public Property EffectType As MsoAnimEffect
        Public Property [Exit] As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property Timing As New Timing
        Public ReadOnly Property EffectInformation As New EffectInformation
        ''' <summary>The name the animation pane shows: the shape's text, or its name when it has none.</summary>
        Public ReadOnly Property DisplayName As String
            Get
                If Shape Is Nothing Then Return ""
                If Shape.HasFrame AndAlso Shape.Store.Chars.Count > 0 Then Return Shape.Store.Text.Split(ChrW(13))(0)
                Return Shape.Name
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return _seq.List.IndexOf(Me) + 1
            End Get
        End Property
        Public Sub Delete()
            _seq.Remove(Me)
        End Sub
        Public Sub MoveTo(ByVal toPos As Integer)
            _seq.List.Remove(Me)
            _seq.List.Insert(toPos - 1, Me)
        End Sub
    End Class

    Public Class Timing
        Public Property TriggerType As Integer = 1
        Public Property TriggerDelayTime As Single
        Public Property Duration As Single = 0.5
        Public Property Speed As Single = 1
    End Class

    Public Class EffectInformation
        Public Property AfterEffect As MsoAnimAfterEffect = CType(0, MsoAnimAfterEffect)
        Public Property TextUnitEffect As Integer
        Public Property AnimateBackground As MsoTriState = MsoTriState.msoFalse
        Public ReadOnly Property SoundEffect As New SoundEffect
    End Class

    Public Class Comments
        Inherits PpCollection(Of Comment)
        Public Function Add(ByVal Left As Single, ByVal Top As Single, ByVal Author As String, ByVal AuthorInitials As String, ByVal Text As String) As Comment
            Dim c As New Comment(Me) With {.Left = Left, .Top = Top, .Author = Author, .AuthorInitials = AuthorInitials, .Text = Text}
            List.Add(c)
            Return c
        End Function
    End Class

    Public Class Comment
        Private ReadOnly _owner As Comments
        Friend Sub New(ByVal owner As Comments)
            _owner = owner
        End Sub
        Public Property Left As Single
        Public Property Top As Single
        Public Property Author As String
        Public Property AuthorInitials As String
        Public Property Text As String
        Public Property DateTime As Date = Date.Now
        Public Sub Delete()
            _owner.List.Remove(Me)
        End Sub
    End Class

End Namespace
