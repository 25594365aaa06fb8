' Exception that records the machine and application state when it is created: every public
' constructor passes My.Computer and My.Application.Info to the library's Computer and
' AssemblyInfos constructors. A DesktopImage is created empty with each instance and holds a
' screenshot only after a caller runs TakeScreenshot on it. All three objects are written into the
' serialization stream with the base data. AddDataValues walks an object's public properties by
' reflection and copies simple values, nested exceptions and string lists into the inherited Data
' dictionary under dotted keys, which BaseException.ToString then prints.
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Exceptions

    <Serializable()> Public Class WindowsApplicationException
        Inherits BaseException
        Implements ISerializable

#Region " Attributs privés "
        Private pioComputer As Devices.Computer
        Private pioAssemblyInfos As Jalralor.Common.ApplicationServices.AssemblyInfos
        ''' <summary>
        ''' This initializer runs for every instance; the deserialization constructor then replaces
        ''' the empty image with the stored one.
        ''' </summary>
        Private pioDesktopImage As New DesktopImage()
#End Region

#Region " Propriétés "

        Public ReadOnly Property Computer() As Devices.Computer
            Get
                Return Me.pioComputer
            End Get
        End Property

        Public ReadOnly Property AssemblyInfo() As Jalralor.Common.ApplicationServices.AssemblyInfos
            Get
                Return Me.pioAssemblyInfos
            End Get
        End Property

        Public ReadOnly Property DesktopImage() As DesktopImage
            Get
                Return Me.pioDesktopImage
            End Get
        End Property

#End Region

#Region " Constructeurs "

        Public Sub New()
            MyBase.New()
            Me.pioComputer = New Common.Devices.Computer(My.Computer)
            Me.pioAssemblyInfos = New Jalralor.Common.ApplicationServices.AssemblyInfos(My.Application.Info)
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
            Me.pioComputer = New Common.Devices.Computer(My.Computer)
            Me.pioAssemblyInfos = New Jalralor.Common.ApplicationServices.AssemblyInfos(My.Application.Info)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
            Me.pioComputer = New Common.Devices.Computer(My.Computer)
            Me.pioAssemblyInfos = New Jalralor.Common.ApplicationServices.AssemblyInfos(My.Application.Info)
        End Sub

#End Region

#Region " ISerializable "

        ''' <summary>
        ''' Restores the three objects under the same keys GetObjectData uses, so renaming a key on
        ''' one side breaks the other.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, _
            ByVal context As StreamingContext)

            MyBase.New(info, context)
            If info Is Nothing = False Then
                Me.pioComputer = CType(info.GetValue("pioComputer", GetType(Devices.Computer)), Devices.Computer)
                Me.pioAssemblyInfos = CType(info.GetValue("pioAssemblyInfos", GetType(Jalralor.Common.ApplicationServices.AssemblyInfos)), Jalralor.Common.ApplicationServices.AssemblyInfos)
                Me.pioDesktopImage = CType(info.GetValue("pioDesktopImage", GetType(DesktopImage)), DesktopImage)
            End If

        End Sub

        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
        Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("pioComputer", Me.pioComputer)
            info.AddValue("pioAssemblyInfos", Me.pioAssemblyInfos)
            info.AddValue("pioDesktopImage", Me.pioDesktopImage)
        End Sub

#End Region

#Region " AddDataValues "

        ''' <summary>
        ''' args must not be Nothing, since GetType is called on it first. Data.Add throws
        ''' ArgumentException on a duplicate key, so calling twice with the same prefix for the same
        ''' values fails.
        ''' </summary>
        Public Sub AddDataValues(Of T)(ByVal args As T, ByVal baseKey As String)
            Dim tpInfo As System.Type = args.GetType()
            Dim piaPropInfos() As PropertyInfo = tpInfo.GetProperties()
            Dim pioPropertyInfo As PropertyInfo
            Dim piasListString As List(Of String)
            Dim piValue As Object
            Dim piCount2 As Integer

            ' A simple value is stored directly under the prefix, e.g. AddDataValues("abc",
            ' "Name") adds Data("Name") = "abc"; any other runtime type falls to the property
            ' walk.
            Select Case args.GetType.ToString
                Case "System.String", _
                    "System.Boolean", _
                    "System.Int64", "System.Int32", "System.Int16"

                    Me.Data.Add(baseKey, args.ToString())

                Case Else

                    ' With prefix "Args" a property Name becomes key "Args.Name"; an empty prefix
                    ' leaves bare property names.
                    If baseKey.Length > 0 Then
                        baseKey &= "."
                    End If

                    ' Only properties whose declared type matches one of the listed names are
                    ' copied; all others, including subclass-typed ones, are skipped.
                    For Each pioPropertyInfo In piaPropInfos
                        Select Case pioPropertyInfo.PropertyType.FullName
                            Case "System.String", _
                                "System.Boolean", _
                                "System.Int64", "System.Int32", "System.Int16"

                                ' piGetValue turns a Nothing value into the text "Nothing", so
                                ' ToString here cannot hit a null.
                                piValue = Me.piGetValue(Of T)(args, pioPropertyInfo)
                                Me.Data.Add(baseKey & pioPropertyInfo.Name, piValue.ToString())

                            ' Exception-typed properties recurse with the extended prefix, e.g. an
                            ' InnerException property yields "InnerException.Message"; when the
                            ' value was Nothing, the recursion receives the string "Nothing" and
                            ' stores it under "InnerException".
                            Case "System.Exception", _
                                "Jalralor.Common.Exceptions.WindowsApplicationException", _
                                "System.IO.FileLoadException", "System.IO.FileNotFoundException"

                                piValue = Me.piGetValue(Of T)(args, pioPropertyInfo)
                                Me.AddDataValues(Of Object)(piValue, baseKey & pioPropertyInfo.Name)

                            ' The match uses the exact assembly-qualified text in FullName, so
                            ' only a List(Of String) whose FullName carries this mscorlib identity
                            ' is expanded.
                            Case "System.Collections.Generic.List`1[[System.String, mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]"
                                piValue = Me.piGetValue(Of T)(args, pioPropertyInfo)
                                piasListString = TryCast(piValue, List(Of String))
                                ' TryCast fails when piGetValue returned "Nothing", so a null list
                                ' is stored as key "Items" = "Nothing"; otherwise elements go
                                ' under "Items.0", "Items.1" and so on.
                                If piasListString Is Nothing Then
                                    Me.Data.Add(baseKey & pioPropertyInfo.Name, piValue.ToString())
                                Else
                                    For piCount2 = 0 To piasListString.Count - 1
                                        AddDataValues(Of String)(piasListString(piCount2), baseKey & pioPropertyInfo.Name & "." & piCount2.ToString())
                                    Next
                                End If

                        End Select
                    Next

            End Select

        End Sub

        ''' <summary>
        ''' Reads a property through reflection, returning the literal string "Nothing" as a marker
        ''' in place of a null value.
        ''' </summary>
        Private Function piGetValue(Of T)(ByVal args As T, ByVal _property As PropertyInfo) As Object
            Dim pioValue As Object

            pioValue = _property.GetValue(args, Nothing)

            If pioValue Is Nothing = False Then
                Return pioValue
            Else
                Return "Nothing"
            End If

        End Function

        ''' <summary>
        ''' Starts the walk with an empty prefix, so top-level keys are plain property names.
        ''' </summary>
        Public Sub AddDataValues(Of T)(ByVal args As T)
            Me.AddDataValues(Of T)(args, "")
        End Sub

#End Region

    End Class
End Namespace
