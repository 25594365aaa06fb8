' Stand-in for Microsoft Office (Excel object model, Microsoft.Office.Interop.Excel): not the real product; only the members this project calls.
' Workbooks and their sheets. A workbook file is the stand-in's own plain XML (see StandInFile.vb):
' Open reads it from disk, Save/SaveAs write it back; a new workbook holds three empty sheets.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly _application As Application
        Private ReadOnly _items As New List(Of Workbook)
        Private _active As Workbook
        Private _newCount As Integer

        Friend Sub New(ByVal application As Application)
            _application = application
        End Sub

        ''' <summary>The open workbooks; add-ins (.xlam) are open but not listed, as in Excel.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Visible.Count()
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim found As Workbook = Find(CStr(Index))
                    If found Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                    Return found
                End If
                ' An index past the end raises ArgumentOutOfRangeException here, not the
                ' COMException that Excel raises.
                Return Visible.ToList()(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Visible.ToList().GetEnumerator()
        End Function

        Friend Function Find(ByVal name As String) As Workbook
            Return _items.FirstOrDefault(Function(w) String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend ReadOnly Property Visible As IEnumerable(Of Workbook)
            Get
                Return _items.Where(Function(w) Not w.IsAddin)
            End Get
        End Property

        Friend ReadOnly Property Active As Workbook
            Get
                If _active IsNot Nothing AndAlso _items.Contains(_active) AndAlso _active.Window.Visible Then Return _active
                Return _items.LastOrDefault(Function(w) Not w.IsAddin AndAlso w.Window.Visible)
            End Get
        End Property

        Friend Sub SetActive(ByVal workbook As Workbook)
            _active = workbook
        End Sub

        ''' <summary>Opens a workbook file; one already open under that path is returned as it is.</summary>
        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                             Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing,
                             Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                             Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
            ' Every argument after Filename is ignored, so ReadOnly or Password change nothing
            ' here; Excel honors them.
            Dim full As String = IO.Path.GetFullPath(Filename)
            Dim already As Workbook = _items.FirstOrDefault(Function(w) String.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase))
            If already IsNot Nothing Then
                already.Activate()
                Return already
            End If
            Dim builtIn As AddIn = _application.AddIns.Cast(Of AddIn)().FirstOrDefault(Function(a) String.Equals(IO.Path.GetFullPath(a.FullName), full, StringComparison.OrdinalIgnoreCase))
            If builtIn IsNot Nothing AndAlso Not IO.File.Exists(full) Then
                ' An add-in the stand-in ships (Solver): opened without a file of its own.
                Dim addin As New Workbook(_application, full)
                addin.Sheets.AddSheet("Feuil1")
                _items.Add(addin)
                Return addin
            End If
            If Not IO.File.Exists(full) Then
                Throw New System.Runtime.InteropServices.COMException("'" & full & "' could not be found. Check the spelling of the file name, and verify that the file location is correct.")
            End If
            Dim book As New Workbook(_application, full)
            StandInFile.Load(book, full)
            book.Saved = True
            _items.Add(book)
            If Not book.IsAddin Then _active = book
            Return book
        End Function

        ''' <summary>A new workbook (Classeur1, Classeur2...) with three sheets, or a copy of a template file.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            _newCount += 1
            Dim book As New Workbook(_application, Nothing, "Classeur" & _newCount)
            ' A Template that is not the path of an existing file, including an XlWBATemplate
            ' constant, is ignored and three blank sheets are made. Excel makes a one-sheet
            ' workbook for xlWBATWorksheet and raises an error for a missing file.
            If Template IsNot Nothing AndAlso TypeOf Template Is String AndAlso IO.File.Exists(CStr(Template)) Then
                StandInFile.Load(book, CStr(Template))
            Else
                For i As Integer = 1 To 3
                    book.Sheets.AddSheet("Feuil" & i)
                Next
            End If
            _items.Add(book)
            _active = book
            Return book
        End Function

        Public Sub Close()
            ' Every workbook, add-ins included, is dropped without saving. Excel asks about
            ' unsaved changes unless alerts are off, and it leaves add-ins open.
            CloseAll()
        End Sub

        Friend Sub Remove(ByVal workbook As Workbook)
            _items.Remove(workbook)
            If _active Is workbook Then _active = Nothing
        End Sub

        Friend Sub CloseAll()
            For Each book As Workbook In _items.ToList()
                Remove(book)
            Next
        End Sub
    End Class

    Public MustInherit Class _Workbook
        Public MustOverride Sub Activate()
        Public MustOverride Sub Save()
    End Class

    Public Class Workbook
        Inherits _Workbook

        Private ReadOnly _application As Application
        Private _fullName As String
        Private _name As String
        Private ReadOnly _sheets As Sheets
        Private ReadOnly _names As Names
        Private _activeSheet As Worksheet

        Friend Sub New(ByVal application As Application, ByVal fullName As String, Optional ByVal name As String = Nothing)
            _application = application
            _fullName = fullName
            _name = If(name, IO.Path.GetFileName(fullName))
            _sheets = New Sheets(Me)
            _names = New Names(Me)
            Window = New Window(Me)
            IsAddin = fullName IsNot Nothing AndAlso fullName.EndsWith(".xlam", StringComparison.OrdinalIgnoreCase)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _application
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(_fullName, _name)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(_fullName Is Nothing, "", IO.Path.GetDirectoryName(_fullName))
            End Get
        End Property

        Friend ReadOnly Property Window As Window
        Friend ReadOnly Property IsAddin As Boolean

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows({Window})
            End Get
        End Property

        Public Property Saved As Boolean
        Public ReadOnly Property HasPassword As Boolean
        Public ReadOnly Property MultiUserEditing As Boolean
        Public Property Final As Boolean
        Public ReadOnly Property [ReadOnly] As Boolean
        Public ReadOnly Property Theme As New OfficeTheme
        ''' <summary>Built-in document properties by name (the stand-in sets none: Last Print Date reads as never printed).</summary>
        Public ReadOnly Property BuiltinDocumentProperties As New DocumentProperties

        Public ReadOnly Property Sheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return _names
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If _activeSheet Is Nothing OrElse Not _sheets.Contains(_activeSheet) Then
                    _activeSheet = _sheets.FirstVisible()
                End If
                Return _activeSheet
            End Get
        End Property

        Friend Sub SetActiveSheet(ByVal sheet As Worksheet)
            _activeSheet = sheet
        End Sub

        Public Overrides Sub Activate()
            _application.Workbooks.SetActive(Me)
        End Sub

        Public Overrides Sub Save()
            ' A workbook that has never been saved raises an error here. Excel saves it under its
            ' default name in the current folder.
            If _fullName Is Nothing Then Throw New System.Runtime.InteropServices.COMException("The workbook has never been saved.")
            StandInFile.Save(Me, _fullName)
            Saved = True
        End Sub

        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing,
                          Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing,
                          Optional ByVal AccessMode As Object = Nothing, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing,
                          Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing)
            _fullName = IO.Path.GetFullPath(CStr(Filename))
            _name = IO.Path.GetFileName(_fullName)
            Save()
        End Sub

        ''' <summary>Closes the workbook; with SaveChanges True, saves it first.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            ' With SaveChanges omitted, the workbook closes unsaved with no prompt. Excel asks
            ' first when there are unsaved changes and alerts are on.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing Then SaveAs(Filename) Else Save()
            End If
            _application.Workbooks.Remove(Me)
        End Sub
    End Class

    ''' <summary>The built-in document properties, read late-bound by name (item, then value).</summary>
    Public Class DocumentProperties
        Private ReadOnly _items As New Dictionary(Of String, DocumentProperty)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal Index As Object) As DocumentProperty
            Get
                Dim found As DocumentProperty = Nothing
                If Not _items.TryGetValue(CStr(Index), found) OrElse found.Value Is Nothing Then
                    Throw New System.Runtime.InteropServices.COMException("Automation error: the property has no value.")
                End If
                Return found
            End Get
        End Property
    End Class

    Public Class DocumentProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>The sheets of a workbook (worksheets only in the stand-in).</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _workbook As Workbook
        Private ReadOnly _items As New List(Of Worksheet)

        Friend Sub New(ByVal workbook As Workbook)
            _workbook = workbook
        End Sub

        Public ReadOnly Property Parent As Workbook
            Get
                Return _workbook
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by name, as in Excel (Object, so members bind late).</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return ItemOf(Index)
            End Get
        End Property

        Friend Function ItemOf(ByVal index As Object) As Worksheet
            If TypeOf index Is String Then
                Dim found As Worksheet = _items.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                Return found
            End If
            Dim i As Integer = CInt(index)
            If i < 1 OrElse i > _items.Count Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
            Return _items(i - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Friend Function Contains(ByVal sheet As Worksheet) As Boolean
            Return _items.Contains(sheet)
        End Function

        Friend Function IndexOf(ByVal sheet As Worksheet) As Integer
            Return _items.IndexOf(sheet) + 1
        End Function

        Friend Function FirstVisible() As Worksheet
            Return _items.FirstOrDefault(Function(s) CInt(s.Visible) = XlSheetVisibility.xlSheetVisible)
        End Function

        Friend Function AddSheet(ByVal name As String, Optional ByVal position As Integer = -1) As Worksheet
            Dim sheet As New Worksheet(_workbook, name)
            If position < 0 OrElse position > _items.Count Then _items.Add(sheet) Else _items.Insert(position, sheet)
            Return sheet
        End Function

        Friend Sub Remove(ByVal sheet As Worksheet)
            _items.Remove(sheet)
        End Sub

        ''' <summary>
        ''' Count and Type are ignored: each call adds one worksheet, where Excel adds Count sheets
        ''' of the given type.
        ''' </summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            Dim n As Integer = 1
            Do While _items.Any(Function(s) s.Name = "Feuil" & n)
                n += 1
            Loop
            Dim position As Integer = _items.Count
            If Before IsNot Nothing Then position = _items.IndexOf(CType(Before, Worksheet))
            If After IsNot Nothing Then position = _items.IndexOf(CType(After, Worksheet)) + 1
            If Before Is Nothing AndAlso After Is Nothing AndAlso _workbook.ActiveSheet IsNot Nothing Then position = _items.IndexOf(CType(_workbook.ActiveSheet, Worksheet))
            Dim sheet As Worksheet = AddSheet("Feuil" & n, position)
            sheet.Activate()
            Return sheet
        End Function
    End Class

    ''' <summary>The defined names of a workbook.</summary>
    Public Class Names
        Implements IEnumerable

        Private ReadOnly _workbook As Workbook
        Private ReadOnly _items As New List(Of Name)

        Friend Sub New(ByVal workbook As Workbook)
            _workbook = workbook
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(Optional ByVal Index As Object = Nothing, Optional ByVal IndexLocal As Object = Nothing, Optional ByVal RefersTo As Object = Nothing) As Name
            ' RefersTo is ignored here, though Excel can find a name by the reference it refers
            ' to. A numeric index out of range raises ArgumentOutOfRangeException rather than
            ' Excel's COMException.
            If Index Is Nothing Then Index = IndexLocal
            If TypeOf Index Is String Then
                Dim found As Name = _items.FirstOrDefault(Function(n) String.Equals(n.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Subscript out of range")
                Return found
            End If
            Return _items(CInt(Index) - 1)
        End Function

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal RefersTo As Object = Nothing, Optional ByVal Visible As Object = Nothing) As Name
            Dim existing As Name = _items.FirstOrDefault(Function(n) String.Equals(n.Name, CStr(Name), StringComparison.OrdinalIgnoreCase))
            If existing Is Nothing Then
                existing = New Name(Me)
                _items.Add(existing)
            End If
            existing.Name = CStr(Name)
            ' The sheet name goes in unquoted, so a sheet named Q1 Data gives =Q1 Data!… where
            ' Excel writes ='Q1 Data'!…. The Visible argument is ignored and Visible stays True.
            existing.RefersTo = If(TypeOf RefersTo Is Range, "=" & CType(RefersTo, Range).Worksheet.Name & "!" & CType(RefersTo, Range).Address(), CStr(RefersTo))
            Return existing
        End Function

        Friend Sub Remove(ByVal name As Name)
            _items.Remove(name)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Name
        Private ReadOnly _names As Names
        Friend Sub New(ByVal names As Names)
            _names = names
        End Sub
        Public Property Name As String
        Public Property RefersTo As Object
        Public Property Visible As Boolean = True
        Public Sub Delete()
            _names.Remove(Me)
        End Sub
    End Class

End Namespace
