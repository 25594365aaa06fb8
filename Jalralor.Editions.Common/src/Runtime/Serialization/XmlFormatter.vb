Imports Jalralor.Editions.Common.Exceptions
Imports System.IO
Imports System.Xml.Serialization
Imports System.Reflection

Namespace Runtime.Serialization
  ''' <summary> Classe de sérialisation XML </summary>
  ''' <remarks></remarks>
  Public NotInheritable Class XmlFormatter
    ''' <summary>
    ''' Error codes for BaseException.ErrorNumber. Both Deserialize and DeserializeString report
    ''' Deserialize_Error_1.
    ''' </summary>
    Private Enum enuExceptionNumber
      Serialize_Error_1 = 2000415
      Serialize_Error_2 = 2000416
      Deserialize_Error_1 = 2000417
    End Enum

    ''' <summary> Serialise un objet en XML </summary>
    ''' <param name="value">               Objet à serialiser </param>
    ''' <param name="serializedObject"> Objet serialisé </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As System.IO.MemoryStream)
      ' The serializer is built from the runtime type of value rather than T, so a derived
      ' instance is written with its own mapping. A Nothing value makes GetType throw, and the
      ' Catch then records "Nothing" as the type. Output starts at the stream's current position,
      ' and the stream is left open and unrewound.
      Dim oSerializer As XmlSerializer

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New XmlSerializer(value.GetType())
        oSerializer.Serialize(serializedObject, value)
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une erreur est survenue durant la sérialisation XML d'un objet", oCurrentException)
        ' Records the runtime type name so the trace shows which type failed to serialize.
        oException.Data.Add("value.GetType", If(value Is Nothing, "Nothing", value.GetType().ToString))
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_1
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Sub

    ''' <summary> Serialise un objet en XML </summary>
    ''' <param name="value">               Objet à serialiser </param>
    ''' <param name="outputFile"> Fichier XML de sortie </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef outputFile As String)
      ' StreamWriter(outputFile) creates the file or overwrites an existing one. The writer is
      ' closed on success and disposed in the Catch on failure, so the file handle is released
      ' before the exception propagates. The ByRef path is never modified.
      Dim oSerializer As XmlSerializer
      Dim oWriter As TextWriter = Nothing

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New XmlSerializer(value.GetType())
        oWriter = New StreamWriter(outputFile)
        oSerializer.Serialize(oWriter, value)
        oWriter.Close()
        oWriter.Dispose()
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une erreur est survenue durant la sérialisation XML d'un objet", oCurrentException)
        oException.Data.Add("value.GetType", If(value Is Nothing, "Nothing", value.GetType().ToString))
        If oWriter IsNot Nothing Then oWriter.Dispose()
        oException.Data.Add("outputFile", outputFile)
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_2
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Sub

    ''' <summary> Deserialise un objet XML </summary>
    ''' <param name="inputFile"> Fichier XML à désérialiser </param>
    ''' <returns> Objet deserialisé </returns>
    ''' <remarks></remarks>
    Public Shared Function Deserialize(Of T)(ByVal inputFile As String) As T
      ' The serializer is built for GetType(T), so the file's root element must match what
      ' XmlSerializer expects for T. A file written from a derived instance by Serialize may
      ' therefore not read back as its base type. The reader is closed on success and disposed on
      ' failure.
      Dim oDeserializedObject As Object
      Dim oSerializer As XmlSerializer
      Dim oReader As TextReader = Nothing

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New XmlSerializer(GetType(T))
        oReader = New StreamReader(inputFile)
        oDeserializedObject = oSerializer.Deserialize(oReader)
        oReader.Close()
        oReader.Dispose()
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        ' XmlSerializer(GetType(T)) produces an object of T's mapping, so DirectCast is enough
        ' here.
        Return DirectCast(oDeserializedObject, T)
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une erreur est survenue durant la désérialisation XML d'un objet", oCurrentException)
        oException.Data.Add("GetType(T)", GetType(T).ToString)
        ' oReader is still Nothing when the StreamReader constructor itself failed, for example
        ' because the file is missing, hence the check.
        If oReader IsNot Nothing Then oReader.Dispose()
        oException.Data.Add("inputFile", inputFile)
        oException.ErrorNumber = enuExceptionNumber.Deserialize_Error_1
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Function

    ''' <summary> Deserialise un objet XML </summary>
    ''' <param name="xmlString"> Chaîne XML à désérialiser </param>
    ''' <returns> Objet deserialisé </returns>
    ''' <remarks></remarks>
    Public Shared Function DeserializeString(Of T)(ByVal xmlString As String) As T
      ' Reads XML from an in-memory string, so no file is touched. A Nothing string makes the
      ' StringReader constructor throw, and that is wrapped as Deserialize_Error_1.
      Dim oDeserialize As TextReader
      Dim oDeserializedObject As Object
      Dim oSerializer As XmlSerializer

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New XmlSerializer(GetType(T))
        oDeserialize = New StringReader(xmlString)
        oDeserializedObject = oSerializer.Deserialize(oDeserialize)
        oDeserialize.Close()
        oDeserialize.Dispose()
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Return DirectCast(oDeserializedObject, T)
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une erreur est survenue durant la désérialisation XML d'un objet", oCurrentException)
        oException.Data.Add("GetType(T)", GetType(T).ToString)
        ' The whole input string is stored in Data, so large documents end up in the exception and
        ' in the trace output.
        oException.Data.Add("xmlString", xmlString)
        oException.ErrorNumber = enuExceptionNumber.Deserialize_Error_1
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Function

  End Class
End Namespace
