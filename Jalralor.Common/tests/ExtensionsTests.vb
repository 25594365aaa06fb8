Imports System.ComponentModel
Imports Jalralor.Common.Extensions
Imports Jalralor.Common.Extensions.Attributes
Imports Jalralor.Common.SqlClient.Enums

Public Class ExtensionsTests

    ''' <summary>
    ''' Name carries both attributes and Age carries neither, so the fallbacks can be tested.
    ''' </summary>
    Public Enum Column
        <StringValue("usr_name"), Description("User name")> Name = 1
        Age = 2
    End Enum

    <Fact>
    Public Sub EnumExtensions_ReadStringValueAndDescription()
        Assert.Equal(">=", enuComparer.HigherOrEquals.GetStringValue())
        Assert.Equal("usr_name", Column.Name.GetStringValue())
        Assert.Equal("Age", Column.Age.GetStringValue())
        Assert.Equal("User name", Column.Name.GetDescription())
        Assert.Equal("Age", Column.Age.GetDescription())
        Assert.Equal("desc", enuOrder.Descending.GetAttributeValue(Of StringValueAttribute, String)())
        ' GetAttributeValue returns Nothing, not the member name, when the attribute is missing.
        Assert.Null(Column.Age.GetAttributeValue(Of StringValueAttribute, String)())
        Assert.True(Column.Name.HasAttribute(Of DescriptionAttribute)())
        Assert.False(Column.Age.HasAttribute(Of StringValueAttribute)())
    End Sub

    <Fact>
    Public Sub SelectTop_CopiesTheFirstRowsOnly()
        Dim table As New DataTable("t")
        table.Columns.Add("id", GetType(Integer))
        For i = 1 To 5 : table.Rows.Add(i) : Next
        ' SelectTop(2) gives rows 1 and 2; asking for 10 of 5 rows returns all 5.
        Dim top = table.SelectTop(2)
        Assert.Equal(New Object() {1, 2}, top.Rows.Cast(Of DataRow).Select(Function(r) r("id")).ToArray())
        Assert.Equal(5, table.SelectTop(10).Rows.Count)
    End Sub

End Class
