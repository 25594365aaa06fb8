Namespace Extensions.Attributes

    ''' <summary>
    ''' An attribute carrying one value, read back by Methods.GetAttributeValue(Of T, R).
    ''' </summary>
    Public Interface IAttribute(Of T)
        ReadOnly Property Value() As T
    End Interface

End Namespace
