' Holds paging request and result figures. Whether paging applies depends on both the caller's
' request and the availability fixed at construction.
Namespace SqlClient.Parameters
	Public Class Paging

		Private _enabled As Boolean = False
		Private _isAvailable As Boolean = False
		Private _pageNumber As Integer = 0
		Private _pageCount As Integer = 0
		''' <summary>
		''' Both totals start at -1, a value no real row or page count takes, while the page fields
		''' start at 0.
		''' </summary>
		Private _totalRowCount As Integer = -1
		Private _totalNbPages As Integer = -1

		Public Property Enabled() As Boolean
			Get
				' Setting Enabled to True on an instance built with isAvailable False still reads
				' False. The requested value is kept, so it takes effect only where paging is
				' available.
				Return Me._enabled And Me._isAvailable
			End Get
			Set(ByVal value As Boolean)
				Me._enabled = value
			End Set
		End Property

		Public Property PageNumber() As Integer
			Get
				Return Me._pageNumber
			End Get
			Set(ByVal Value As Integer)
				Me._pageNumber = Value
			End Set
		End Property

		Public Property PageCount() As Integer
			Get
				Return Me._pageCount
			End Get
			Set(ByVal Value As Integer)
				Me._pageCount = Value
			End Set
		End Property

		Public Property TotalRowCount() As Integer
			Get
				Return Me._totalRowCount
			End Get
			Set(ByVal Value As Integer)
				Me._totalRowCount = Value
			End Set
		End Property

		Public Property TotalNbPages() As Integer
			Get
				Return Me._totalNbPages
			End Get
			Set(ByVal Value As Integer)
				Me._totalNbPages = Value
			End Set
		End Property

		''' <summary>
		''' Availability can only be set here; no member changes it later.
		''' </summary>
		Public Sub New(ByVal isAvailable As Boolean)
			Me._isAvailable = isAvailable
		End Sub
	End Class
End Namespace
