' Copies assembly details from the Visual Basic runtime into plain serializable objects.
' AssemblyInfos takes the name and version from an AssemblyInfo and wraps each loaded assembly it
' keeps in an Assemby, whose constructor copies identity and path values from a
' System.Reflection.Assembly. Every value is read once during construction and then only returned,
' so the objects describe the process at that moment. The parameterless constructors leave strings
' empty, Version as Nothing and the collection empty.
Imports Microsoft.VisualBasic.ApplicationServices
Namespace ApplicationServices

    <Serializable()> _
    Public Class AssemblyInfos
        Private pisAssemblyName As String = ""
        ''' <summary>
        ''' Created at field initialization, so the collection is never Nothing, even after the
        ''' parameterless constructor; the property returns this same instance, so changes made by
        ''' callers alter this object.
        ''' </summary>
        Private picolLoadedAssemblies As New System.Collections.ObjectModel.Collection(Of Assemby)
        ''' <summary>
        ''' Only the AssemblyInfo constructor sets this; otherwise Version returns Nothing.
        ''' </summary>
        Private pioVersion As System.Version
        Public Sub New()
        End Sub
        Public Sub New(ByVal applicationInfos As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo)
            With applicationInfos
                Me.pisAssemblyName = .AssemblyName
                Me.pioVersion = .Version
                For Each obj As System.Reflection.Assembly In .LoadedAssemblies
                    ' Keeps only assemblies that are not dynamic. Dynamic assemblies are skipped,
                    ' so this list can be
                    ' shorter than LoadedAssemblies.
                    If Not obj.IsDynamic Then
                        Me.picolLoadedAssemblies.Add(New Assemby(obj))
                    End If
                Next
            End With
        End Sub

        Public ReadOnly Property AssemblyName() As String
            Get
                Return Me.pisAssemblyName
            End Get
        End Property

        Public ReadOnly Property LoadedAssemblies() As System.Collections.ObjectModel.Collection(Of Jalralor.Common.ApplicationServices.Assemby)
            Get
                Return Me.picolLoadedAssemblies
            End Get
        End Property

        Public ReadOnly Property Version() As System.Version
            Get
                Return Me.pioVersion
            End Get
        End Property

    End Class


    <System.Serializable()> _
    Public Class Assemby
        ''' <summary>
        ''' These start as empty strings so the parameterless constructor yields "" rather than
        ''' Nothing, but the reflection constructor overwrites them with whatever the assembly
        ''' reports.
        ''' </summary>
        Private pisCodeBase As String = ""
        Private pisEscapedCodeBase As String = ""
        Private pisFullName As String = ""
        Private pibLoadedFromGac As Boolean
        Private pisLocation As String = ""

        Public Sub New()
        End Sub
        Public Sub New(ByVal assembly As System.Reflection.Assembly)
            With assembly
                ' Each member is read once here and kept in a field; an exception from any read
                ' propagates and no object is created.
                pisCodeBase = .CodeBase
                pisEscapedCodeBase = .EscapedCodeBase
                pisFullName = .FullName
                pibLoadedFromGac = .GlobalAssemblyCache
                pisLocation = .Location
            End With
        End Sub

        Public ReadOnly Property CodeBase() As String
            Get
                Return Me.pisCodeBase
            End Get
        End Property

        Public ReadOnly Property EscapedCodeBase() As String
            Get
                Return Me.pisEscapedCodeBase
            End Get
        End Property

        Public ReadOnly Property FullName() As String
            Get
                Return Me.pisFullName
            End Get
        End Property

        Public ReadOnly Property LoadedFromGac() As Boolean
            Get
                Return Me.pibLoadedFromGac
            End Get
        End Property

        Public ReadOnly Property Location() As String
            Get
                Return Me.pisLocation
            End Get
        End Property

    End Class
End Namespace
