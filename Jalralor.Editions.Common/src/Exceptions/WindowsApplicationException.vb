' Defines a Windows application exception that, when built through its public constructors,
' records machine details from My.Computer and assembly details from My.Application.Info, and
' holds a DesktopImage that starts with no image until a caller runs TakeScreenshot on it. All
' three objects are written to the serialization data and read back by the protected constructor
' under the same keys. AddDataValues walks an object's public properties by reflection and
' flattens the simple ones into the inherited Data dictionary under dotted keys, recursing into
' exception-typed properties and string lists.
Imports System.Runtime.Serialization

Namespace Exceptions
    ''' <summary>
    ''' Exception specifique aux projets windows
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class WindowsApplicationException
        Inherits BaseException

#Region "Declaration"

        ''' <summary>
        ''' Built in each public constructor from My.Computer and restored in the serialization
        ''' constructor.
        ''' </summary>
        Private pioComputer As Jalralor.Editions.Common.Devices.Computer
        Private pioAssemblyInfos As Jalralor.Editions.Common.ApplicationServices.AssemblyInfos
        ''' <summary>
        ''' The field initializer gives every instance an empty DesktopImage, whose HasImage is
        ''' False until a screenshot is taken through the DesktopImage property.
        ''' </summary>
        Private pioDesktopImage As New DesktopImage()

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            pioComputer = New Jalralor.Editions.Common.Devices.Computer(My.Computer)
            pioAssemblyInfos = New Jalralor.Editions.Common.ApplicationServices.AssemblyInfos(My.Application.Info)
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
            pioComputer = New Jalralor.Editions.Common.Devices.Computer(My.Computer)
            pioAssemblyInfos = New Jalralor.Editions.Common.ApplicationServices.AssemblyInfos(My.Application.Info)

        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            If Not info Is Nothing Then
                ' The keys read here must match those written in GetObjectData.
                pioComputer = CType(info.GetValue("pioComputer", Type.GetType("Jalralor.Editions.Common.Devices.Computer")), Jalralor.Editions.Common.Devices.Computer)
                pioAssemblyInfos = CType(info.GetValue("pioAssemblyInfos", Type.GetType("Jalralor.Editions.Common.ApplicationServices.AssemblyInfos")), Jalralor.Editions.Common.ApplicationServices.AssemblyInfos)
                pioDesktopImage = CType(info.GetValue("pioDesktopImage", Type.GetType("Jalralor.Editions.Common.Exceptions.DesktopImage")), DesktopImage)
            End If
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
            pioComputer = New Jalralor.Editions.Common.Devices.Computer(My.Computer)
            pioAssemblyInfos = New Jalralor.Editions.Common.ApplicationServices.AssemblyInfos(My.Application.Info)
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Computer As Jalralor.Editions.Common.Devices.Computer
            Get
                Return Me.pioComputer
            End Get
        End Property

        Public ReadOnly Property AssemblyInfo As Jalralor.Editions.Common.ApplicationServices.AssemblyInfos
            Get
                Return Me.pioAssemblyInfos
            End Get
        End Property

        Public ReadOnly Property DesktopImage As DesktopImage
            Get
                Return Me.pioDesktopImage
            End Get
        End Property

#End Region

#Region "Serialization"

        ' Surcharge de la methode pour insertion des champs supplementaires
        <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
        Public Overloads Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Writes the message and error number before the three added objects.
            MyBase.GetObjectData(info, context)
            info.AddValue("pioComputer", pioComputer)
            info.AddValue("pioAssemblyInfos", pioAssemblyInfos)
            info.AddValue("pioDesktopImage", pioDesktopImage)
        End Sub

#End Region

#Region "Methodes Publiques"

        ''' <summary>
        ''' Stores a single value when args is a string, Boolean or 16-, 32- or 64-bit integer, and
        ''' otherwise stores one entry per supported property; Data.Add throws ArgumentException
        ''' when a key already exists, so repeating a call with the same baseKey fails.
        ''' </summary>
        Public Sub AddDataValues(Of T)(args As T, baseKey As String)

            Dim property1 As System.Reflection.PropertyInfo

            ' args must not be Nothing, since GetType is called on it.
            Dim targetType As Type = args.GetType
            Dim properties() As System.Reflection.PropertyInfo = targetType.GetProperties
            Dim value As Object

            ' Dispatches on the runtime type rather than T, so a boxed Int32 passed as Object
            ' still takes the simple branch.
            Select Case args.GetType.ToString
                Case "System.String", _
                         "System.Boolean", "System.Int64", "System.Int32", "System.Int16"

                    Data.Add(baseKey, args.ToString)

                Case Else

                    ' Je suis un complexe
                    If baseKey.Length > 0 Then baseKey += "."
                    ' Example: baseKey "Order" with properties Id 5 and Name "X" gives "Order.Id"
                    ' = "5" and "Order.Name" = "X"; an empty baseKey gives "Id" and "Name".
                    For Each property1 In properties
                        ' Matches on the property's declared type, so a property declared as
                        ' Object is skipped even when it holds a string; types not listed are
                        ' ignored.
                        Select Case property1.PropertyType.FullName
                            Case "System.String", _
                                "System.Boolean", "System.Int64", "System.Int32", "System.Int16"
                                value = piGetValue(args, property1)
                                Data.Add(baseKey & property1.Name, value.ToString)
                            Case "System.Exception", _
                                 "Jalralor.Editions.Common.Exceptions.WindowsApplicationException", _
                                 "System.IO.FileLoadException", _
                                 "System.IO.FileNotFoundException"
                                ' L'erreur a genere une erreur => traitement de l'erreur de second niveau...
                                value = piGetValue(args, property1)
                                ' Recursing on an exception property prefixes its fields, e.g.
                                ' "InnerException.Message"; a null property arrives as the text
                                ' "Nothing" and is stored as a plain value.
                                AddDataValues(Of Object)(value, baseKey & property1.Name)
                            ' Matches only when the runtime reports exactly this
                            ' assembly-qualified name for List(Of String).
                            Case "System.Collections.Generic.List`1[[System.String, mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]"
                                ' Tableau de chaine de caractere
                                Dim myListOfString As List(Of String) = TryCast(piGetValue(args, property1), List(Of String))
                                Dim i As Integer
                                Dim listKey As String = baseKey & property1.Name & "."
                                ' A missing list gives an upper bound of -1 and adds nothing;
                                ' otherwise items get keys such as "Tags.0" and "Tags.1".
                                For i = 0 To If(myListOfString Is Nothing, 0, myListOfString.Count) - 1
                                    AddDataValues(Of String)(myListOfString(i), listKey & i.ToString)
                                Next
                        End Select

                    Next

            End Select


        End Sub

        Public Sub AddDataValues(Of T)(args As T)
            ' An empty prefix leaves top-level property names unqualified.
            AddDataValues(Of T)(args, "")
        End Sub

        ''' <summary>
        ''' Reads a non-indexed property by reflection and substitutes the text "Nothing" for a null
        ''' value, so callers can always call ToString on the result.
        ''' </summary>
        Private Function piGetValue(Of T)(args As T, _property As System.Reflection.PropertyInfo) As Object
            Dim outputValue As Object = _property.GetValue(args, Nothing)
            If Not (outputValue Is Nothing) Then
                Return outputValue
            End If
            Return "Nothing"
        End Function

#End Region
    End Class

End Namespace
