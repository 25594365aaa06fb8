Imports Jalralor.Editions.Common.Exceptions
Imports Jalralor.Editions.Common.Runtime.Serialization

Public Class ExceptionsTests

    ''' <summary>
    ''' Sample argument object for AddDataValues. Each public property becomes a Data entry under
    ''' the given prefix. The exception held in Failure is itself expanded, so its Message appears
    ''' as args.Failure.Message.
    ''' </summary>
    Public Class Args
        Public Property Component As String = "Office2010\Excel"
        Public Property AuCount As Integer = 3
        Public Property Failure As Exception = New IO.FileNotFoundException("config.xml missing")
    End Class

    <Fact>
    Public Sub WindowsApplicationException_SerializedToStringAndBack_KeepsDataNumberAndSnapshot()
        Dim ex As New WindowsApplicationException("start failed", New InvalidOperationException("inner"))
        ex.ErrorNumber = 2017720
        ex.AddDataValues(New Args(), "args")
        ' The screenshot is taken before serialization so the test can check that the image
        ' survives the string round trip.
        ex.DesktopImage.TakeScreenshot()

        Dim text As String = Nothing
        ' The ByRef text receives the serialized exception, and Deserialize rebuilds a new
        ' instance from that string alone.
        BinaryFormatter.Serialize(Of WindowsApplicationException)(ex, text)
        Dim back As WindowsApplicationException = Nothing
        BinaryFormatter.Deserialize(Of WindowsApplicationException)(back, text)

        Assert.Equal("start failed", back.Message)
        Assert.Equal(2017720, back.ErrorNumber)
        Assert.Equal("Office2010\Excel", back.Data("args.Component"))
        ' Data values come back as text: the integer 3 is stored as "3".
        Assert.Equal("3", back.Data("args.AuCount"))
        Assert.Equal("config.xml missing", back.Data("args.Failure.Message"))
        Assert.Equal("inner", back.InnerException.Message)
        ' Computer and AssemblyInfo are filled by the exception itself, not by the test, and they
        ' are kept through serialization.
        Assert.Equal(Environment.MachineName, back.Computer.Name)
        Assert.False(String.IsNullOrEmpty(back.AssemblyInfo.AssemblyName))
        Assert.True(back.DesktopImage.HasImage)
        Dim report As String = back.ToString()
        ' ToString includes the error number and the flattened Data entries as "key : value"
        ' lines.
        Assert.Contains("Numéro JALRALOR : 2017720", report)
        Assert.Contains("args.Component : Office2010\Excel", report)
    End Sub

    <Fact>
    Public Sub SqlException_RoundTrip_KeepsCommandInformations()
        Dim ex As New SqlException("query failed")
        ex.SetInformations("Data Source=.", "ps_GetUser", "@id=1")
        Dim text As String = Nothing
        BinaryFormatter.Serialize(Of SqlException)(ex, text)
        Dim back As SqlException = Nothing
        BinaryFormatter.Deserialize(Of SqlException)(back, text)
        Assert.Equal("ps_GetUser", back.CommandText)
        Assert.Equal("@id=1", back.ParameterList)
    End Sub

    <Fact>
    Public Sub BinaryFormatter_CorruptInput_ThrowsBaseExceptionWithItsNumber()
        Dim target As WebServerException = Nothing
        ' "%%%" is not base64, so decoding fails before any deserialization. The next case is
        ' valid base64 that holds no serialized object. The two failures carry different error
        ' numbers.
        Dim notBase64 = Assert.Throws(Of BaseException)(Sub() BinaryFormatter.Deserialize(Of WebServerException)(target, "%%%"))
        Assert.Equal(2000408, notBase64.ErrorNumber)
        Dim garbage = Assert.Throws(Of BaseException)(Sub() BinaryFormatter.Deserialize(Of WebServerException)(target, Convert.ToBase64String(New Byte() {1, 2, 3, 4})))
        Assert.Equal(2000410, garbage.ErrorNumber)
    End Sub

    <Fact>
    Public Sub AssemblyResolve_FindsLoadedAssemblyWhateverItsVersion()
        ' The requested version differs from the loaded assembly's, yet the resolver matches by
        ' name and returns that assembly. An unknown name resolves to Nothing.
        Dim found = Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve(Nothing, New ResolveEventArgs("Jalralor.Editions.Common, Version=9.9.9.9, Culture=neutral, PublicKeyToken=null"))
        Assert.Same(GetType(BaseException).Assembly, found)
        Assert.Null(Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve(Nothing, New ResolveEventArgs("Unknown.Assembly, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null")))
    End Sub

End Class
