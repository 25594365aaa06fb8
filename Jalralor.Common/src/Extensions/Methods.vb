Option Strict On

Imports System.ComponentModel
Imports System.Reflection

Namespace Extensions

    Public Module Methods

        <System.Runtime.CompilerServices.Extension()>
        Public Function GetDescription(ByVal value As [Enum]) As String
            ' value must be a single named member. The ToString of a combined flag value or an
            ' undefined number names no field.
            Dim fi As FieldInfo = value.GetType().GetField(value.ToString())
            Dim attributes As DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
            ' Without a Description attribute, the member name is returned.
            If attributes.Length > 0 Then
                Return attributes(0).Description
            Else
                Return value.ToString()
            End If
        End Function

        ''' <summary>
        ''' Finds the attribute of type T on the enum member's field and reads its value through
        ''' Attributes.IAttribute(Of R), so T must implement IAttribute(Of R) for the same R or the
        ''' DirectCast fails.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function GetAttributeValue(Of T, R)(ByVal value As [Enum]) As R
            Try
                Dim fi As FieldInfo = value.GetType().GetField(value.ToString())
                ' Only attributes declared directly on the field count. The single-named-member
                ' rule noted in GetDescription holds here too.
                Dim attrs() As Object = fi.GetCustomAttributes(GetType(T), False)
                If attrs.Length > 0 Then
                    Return DirectCast(attrs(0), Attributes.IAttribute(Of R)).Value
                Else
                    ' A member without a T attribute yields the default of R: Nothing for
                    ' reference types, and 0 or False for value types.
                    Return Nothing
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Uses the same field lookup as GetAttributeValue but only tests presence, so it can tell
        ''' an absent attribute from one whose value equals the default of R.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function HasAttribute(Of T)(ByVal value As [Enum]) As Boolean
            Try
                Dim fi As FieldInfo = value.GetType().GetField(value.ToString())
                Dim attributes() As Object = fi.GetCustomAttributes(GetType(T), False)
                If attributes.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function GetStringValue(ByVal value As [Enum]) As String
            Try
                ' Get fieldinfo for this type
                Dim fi As FieldInfo = value.GetType().GetField(value.ToString())

                ' Get the stringvalue attributes
                Dim attrs() As Attributes.StringValueAttribute = DirectCast(fi.GetCustomAttributes(GetType(Jalralor.Common.Extensions.Attributes.StringValueAttribute), False), Jalralor.Common.Extensions.Attributes.StringValueAttribute())

                ' Return the first if there was a match.
                If attrs.Length > 0 Then
                    ' Only the first attribute returned is read.
                    Return attrs(0).Value
                Else
                    ' Falling back to the member name means a named member never yields Nothing
                    ' here.
                    Return value.ToString()
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

#Region " DataTable "

        ''' <summary>
        ''' Returns a new table with the first rowCount rows of source, in its Rows order, and
        ''' leaves source unchanged.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function SelectTop(ByVal source As DataTable, ByVal rowCount As Integer) As DataTable
            Dim result As DataTable
            Dim i As Integer

            Try
                ' Clone copies the schema and constraints but no rows, so ImportRow can add rows
                ' that keep their values and row state.
                result = source.Clone()

                ' For example, with 10 rows a rowCount of 3 copies rows 0 to 2, and 50 is clamped
                ' to 10. Zero or a negative count skips the loop and returns an empty table that
                ' keeps the schema.
                If rowCount > source.Rows.Count Then
                    rowCount = source.Rows.Count
                End If

                For i = 0 To rowCount - 1
                    result.ImportRow(source.Rows(i))
                Next

                Return result
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

    End Module

End Namespace
