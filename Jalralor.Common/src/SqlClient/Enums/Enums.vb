' Gives each SQL query option a text form through the StringValue attribute: matching versus
' non-matching item lists, comparison operators, sort direction and a search mode code.
Imports Jalralor.Common.Extensions.Attributes

Namespace SqlClient.Enums

    Public Enum enuQueryType

        <StringValue("")> _
        ListOfItemsCorresponding = 1

        <StringValue("-")> _
        ListOfItemsNotCorresponding = 2

    End Enum

    Public Enum enuComparer

        <StringValue("=")> _
        [Equals] = 1

        <StringValue(">")> _
        [HigherThan] = 2

        <StringValue(">=")> _
        [HigherOrEquals] = 3

        <StringValue("<")> _
        [LowerThan] = 4

        <StringValue("<=")> _
        [LowerOrEquals] = 5

    End Enum

    Public Enum enuOrder

        ''' <summary>
        ''' none is -1 both as value and as text, outside the 1 and 2 used by the real sort
        ''' directions.
        ''' </summary>
        <StringValue("-1")> _
        none = -1

        <StringValue("asc")> _
        Ascending = 1

        <StringValue("desc")> _
        Descending = 2

    End Enum

    Public Enum enuSearchType

        <StringValue("0")> _
        [TOTALE] = 0

        <StringValue("1")> _
        [FREETEXTTABLE] = 1

        <StringValue("2")> _
        [CONTAINSTABLE] = 2

    End Enum

End Namespace
