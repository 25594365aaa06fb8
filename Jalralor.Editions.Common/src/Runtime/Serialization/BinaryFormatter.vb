Imports System.Reflection
Imports Jalralor.Editions.Common.Exceptions
Imports System.Runtime.Serialization
Imports System.IO
Imports System.IO.Compression

Namespace Runtime.Serialization
  ''' <summary> Classe de gestion de la sérialisation des objets .NET </summary>
  ''' <remarks></remarks>
  Public NotInheritable Class BinaryFormatter
#Region " Declarations "
    ''' <summary>
    ''' Error codes copied into BaseException.ErrorNumber by the overloads below. The base64,
    ''' byte-array and stream variants of Serialize use codes 1, 2 and 3, and Deserialize does the
    ''' same, so the number shows which layer wrapped the failure. The MemoryStream and GZipStream
    ''' serializers share Serialize_Error_3.
    ''' </summary>
    Private Enum enuExceptionNumber
      Deserialize_Error_1 = 2000408
      Deserialize_Error_2 = 2000409
      Deserialize_Error_3 = 2000410
      piResolveAssembly_Error = 2000411
      Serialize_Error_1 = 2000412
      Serialize_Error_2 = 2000413
      Serialize_Error_3 = 2000414
    End Enum
#End Region

    ''' <summary>
    ''' A private constructor stops instantiation, so every member is reached through the class
    ''' itself.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Serialize "

    ''' <summary> Sérialise un objet quelconque </summary>
    ''' <param name="value">               Objet à sérialiser </param>
    ''' <param name="base64SerializedObject"> Base 64 encodé de l'objet sérialisé </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef base64SerializedObject As String)
      ' Delegates to the byte-array overload, then encodes its result as base64. A BaseException
      ' raised by an inner overload passes through untouched, so it keeps its original
      ' ErrorNumber. Any other failure is wrapped here as Serialize_Error_1.
      Dim iaSerializedObject() As Byte = Nothing
      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        Serialize(Of T)(value, iaSerializedObject)
        base64SerializedObject = Convert.ToBase64String(iaSerializedObject)
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oBaseException As BaseException
        ' A bare Throw keeps the inner stack trace and error number instead of wrapping a second
        ' time.
        Throw
      Catch oException As Exception
        Dim oNewException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oException)
        oNewException.ErrorNumber = enuExceptionNumber.Serialize_Error_1
        Trace.TraceError("Error : " & oNewException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oNewException
      End Try
    End Sub

    ''' <summary> Sérialise un objet quelconque </summary>
    ''' <param name="value">               Objet à sérialiser </param>
    ''' <param name="serializedObject"> Tableau de de byte de l'objet sérialisé </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject() As Byte)
      ' Serializes into a private MemoryStream through the MemoryStream overload, then copies the
      ' bytes out. The stream is closed in Finally on both the success and failure paths, and the
      ' returned array holds its own copy of the bytes.
      Dim oStream As MemoryStream = Nothing

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oStream = New MemoryStream

        Serialize(Of T)(value, oStream)

        ' The formatter leaves Position at the end of what it wrote. Without rewinding, the Read
        ' below would copy zero bytes into the array.
        oStream.Position = 0
        ' The upper bound is Length - 1, so a 37-byte stream gives an array with indices 0 to 36.
        ' A stream longer than Int32.MaxValue makes CInt throw OverflowException, which is wrapped
        ' as Serialize_Error_2.
        ReDim serializedObject(CInt(oStream.Length) - 1)
        ' On a MemoryStream, a single Read returns every remaining byte, so one call fills the
        ' whole array.
        oStream.Read(serializedObject, 0, CInt(oStream.Length))

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oBaseException As BaseException
        Throw
      Catch oException As Exception
        Dim oNewException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oException)
        oNewException.ErrorNumber = enuExceptionNumber.Serialize_Error_2
        Trace.TraceError("Error : " & oNewException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oNewException
      Finally
        If Not oStream Is Nothing Then oStream.Close()
      End Try
    End Sub

    ''' <summary> Sérialise un objet quelconque </summary>
    ''' <param name="value">               Objet à sérialiser </param>
    ''' <param name="serializedObject"> Conteneur de l'objet sérialisé </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As MemoryStream)
      ' This overload does the real work for the byte-array and base64 paths. The Simple assembly
      ' style writes assembly names without version details. It writes at the stream's current
      ' position and neither rewinds nor closes the stream, so the caller keeps ownership. The
      ' ByRef parameter is never reassigned.
      Dim oSerializer As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        oSerializer.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple

        oSerializer.Serialize(serializedObject, value)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oSerializationException As SerializationException
        Dim oException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oSerializationException)
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_3
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oCurrentException)
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_3
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Sub

    ''' <summary> Sérialise un objet quelconque </summary>
    ''' <param name="value">               Objet à sérialiser </param>
    ''' <param name="serializedObject"> Conteneur de l'objet sérialisé </param>
    ''' <remarks></remarks>
    Public Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As GZipStream)
      ' Same steps as the MemoryStream overload, but the graph goes through the caller's
      ' GZipStream. That stream must be in compress mode. Its final compressed block is written
      ' only when the caller closes it, because this method leaves it open.
      Dim oSerializer As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oSerializer = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        oSerializer.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple

        oSerializer.Serialize(serializedObject, value)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oSerializationException As SerializationException
        Dim oException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oSerializationException)
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_3
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      Catch oCurrentException As Exception
        Dim oException As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oCurrentException)
        oException.ErrorNumber = enuExceptionNumber.Serialize_Error_3
        Trace.TraceError("Error : " & oException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oException
      End Try
    End Sub

#End Region

#Region " Deserialize "

    ''' <summary> Charge un objet à partir d'un Base 64 encodé </summary>
    ''' <param name="base64SerializedObject"> Base 64 encodé de l'objet à charger </param>
    ''' <param name="deserializedObject">         Objet chargé </param>
    ''' <remarks></remarks>
    Public Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, ByVal base64SerializedObject As String)
      ' Decodes the base64 text and hands the bytes to the byte-array overload. Malformed base64
      ' or a Nothing string makes Convert throw, and that is wrapped as Deserialize_Error_1. A
      ' BaseException from deeper layers passes through unchanged.
      Dim iaSerializedObject() As Byte
      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        iaSerializedObject = Convert.FromBase64String(base64SerializedObject)
        Deserialize(Of T)(deserializedObject, iaSerializedObject)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oBaseException As BaseException
        Throw
      Catch oException As Exception
        Dim oNewException As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oException)
        oNewException.ErrorNumber = enuExceptionNumber.Deserialize_Error_1
        Trace.TraceError("Error : " & oNewException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oNewException
      End Try
    End Sub

    ''' <summary> Charge un objet à partir d'un tableau de byte [] </summary>
    ''' <param name="serializedObject"> Tableau de byte contenant l'objet à charger (sérialise) </param>
    ''' <param name="deserializedObject">         Objet chargé </param>
    ''' <remarks></remarks>
    Public Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, ByVal serializedObject() As Byte)
      ' Wraps the array in a MemoryStream and deserializes through the stream overload. That
      ' overload closes the stream itself, and closing it again in Finally does no harm. A Nothing
      ' array fails in the MemoryStream constructor and becomes Deserialize_Error_2.
      Dim oStream As MemoryStream = Nothing
      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        oStream = New MemoryStream(serializedObject)

        Deserialize(Of T)(deserializedObject, oStream)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oBaseException As BaseException
        Throw
      Catch oException As Exception
        Dim oNewException As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oException)
        oNewException.ErrorNumber = enuExceptionNumber.Deserialize_Error_2
        Trace.TraceError("Error : " & oNewException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oNewException
      Finally
        If Not oStream Is Nothing Then oStream.Close()
      End Try
    End Sub

    ''' <summary> Charge un objet à partir d'un flux mémoire </summary>
    ''' <param name="serializedObject"> Conteneur de l'objet à charger </param>
    ''' <param name="deserializedObject">         Objet chargé </param>
    ''' <remarks></remarks>
    Public Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, ByVal serializedObject As MemoryStream)
      ' The AssemblyResolve handler is attached only for the duration of this call and detached in
      ' Finally. Unlike the outer overloads, this one wraps every exception, including a
      ' BaseException thrown by the resolve handler, as Deserialize_Error_3.
      Dim oSerializer As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
      Dim oDeserializedObject As Object

      Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Trace.Indent()
      Try
        ' When the runtime cannot load an assembly named in the stream, this handler scans the
        ' assemblies already loaded in the AppDomain. It returns the one whose first and fourth
        ' comma-separated name fields match the request. A requested name with fewer than four
        ' fields yields Nothing, and loading then fails.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve

        ' Reading always starts at offset 0, whatever position the caller left. The stream must
        ' therefore be seekable.
        serializedObject.Position = 0
        oSerializer.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        ' The formatter asks this binder to map each serialized assembly and type name to a Type.
        oSerializer.Binder = New WeakToStrongNameBinder
        oDeserializedObject = oSerializer.Deserialize(serializedObject)
        ' If the root of the graph is not a T, CType throws InvalidCastException, which the Catch
        ' below wraps.
        deserializedObject = CType(oDeserializedObject, T)

        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
      Catch oException As Exception
        Dim oNewException As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oException)
        oNewException.ErrorNumber = enuExceptionNumber.Deserialize_Error_3
        Trace.TraceError("Error : " & oNewException.ToString())
        Trace.Unindent()
        Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), MethodInfo.GetCurrentMethod().ToString()))
        Throw oNewException
      Finally
        ' The caller's stream is closed on every path, so it cannot be reused after this call.
        ' Removing the handler here keeps it from outliving the call even when deserialization
        ' fails.
        serializedObject.Close()
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Editions.Common.Reflection.Assembly.AssemblyResolve
      End Try
    End Sub

#End Region

  End Class

End Namespace
