Option Explicit On
Option Strict On

Imports System.IO

Imports Jalralor.Common.Exceptions


Namespace Runtime.Serialization

    ''' <summary>
    ''' Static helpers around XmlSerializer. Each method writes a BEGIN and an END trace line naming
    ''' its own signature. On failure it wraps the exception in a BaseException, sets an error
    ''' number, records its inputs in Data, logs the result with Trace.TraceError and throws it.
    ''' </summary>
    Public NotInheritable Class XmlFormatter

#Region " Codes Erreur "

        ''' <summary>
        ''' These values go into BaseException.ErrorNumber. Each Serialize overload has its own
        ''' code, while both deserializers share Deserialize_Error_1 and are told apart by the Data
        ''' key they add (inputFile or xmlString).
        ''' </summary>
        Private Enum enuExceptionNumber As Integer

            Serialize_Error_1 = 2000415
            Serialize_Error_2 = 2000416
            Deserialize_Error_1 = 2000417

        End Enum

#End Region

#Region "Xml Serialization"

        ''' <summary>
        ''' Sérialise une objet en document XML.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="value">Objet à sérialiser</param>
        ''' <param name="serializedObject">Objet sandard sériaisé en XML</param>
        Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, _
                ByRef serializedObject As MemoryStream)

            Dim oXmlSerializer As System.Xml.Serialization.XmlSerializer

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            ' The Trace indent level is shared by all trace output, so each path below ends with
            ' exactly one Unindent to match this Indent; without it every later trace line would
            ' stay shifted.
            Trace.Indent()
            Try

                ' The serializer is built from the runtime type of value rather than from T, so an
                ' instance of a derived class is written with its own public members.
                oXmlSerializer = New System.Xml.Serialization.XmlSerializer(value.GetType)

                ' XmlSerializer writes at the stream's current position and leaves the position
                ' after the XML, so the caller must seek back before reading what was written.
                oXmlSerializer.Serialize(serializedObject, value)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Catch ex As Exception
                ' The original exception becomes InnerException, and Data keeps the runtime type
                ' name so it appears in the logged text.
                Dim newJalralorEx As New BaseException("Une erreur est survenue durant la sérialisation XML d'un objet", ex)
                newJalralorEx.Data.Add("value.GetType", value.GetType.ToString)
                newJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_1)

                Trace.TraceError("Error : " & newJalralorEx.ToString)

                ' Unindent is repeated here because the success path's Unindent is skipped when
                ' the failure happens before it.
                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Throw newJalralorEx

            End Try

        End Sub

        ''' <summary>
        ''' Serializes object to Xml file.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="value">object to serialize</param>
        ''' <param name="outputFile">serialize file</param>
        Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, ByRef outputFile As String)

            Dim oSerializer As System.Xml.Serialization.XmlSerializer
            Dim oWriter As TextWriter = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Trace.Indent()
            Try

                oSerializer = New System.Xml.Serialization.XmlSerializer(value.GetType)
                ' StreamWriter creates the file, or overwrites an existing one, and writes UTF-8
                ' text.
                oWriter = New StreamWriter(outputFile)
                oSerializer.Serialize(oWriter, value)
                ' Closing flushes the buffered text; until then the file on disk may hold only
                ' part of the XML.
                oWriter.Close()
                oWriter.Dispose()

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))


            Catch ex As Exception
                Dim newJalralorEx As New BaseException("Une erreur est survenue durant la sérialisation XML d'un objet", ex)
                newJalralorEx.Data.Add("value.GetType", value.GetType.ToString)
                newJalralorEx.Data.Add("outputFile", outputFile)
                ' This releases the file handle only when the failure came after the writer was
                ' opened; oWriter is still Nothing if the serializer or the file could not be
                ' created.
                If oWriter IsNot Nothing Then oWriter.Dispose()
                newJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_2)

                Trace.TraceError("Error : " & newJalralorEx.ToString)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Throw newJalralorEx

            End Try

        End Sub

        ''' <summary>
        ''' Deserializes object from disk 
        ''' </summary>
        ''' <typeparam name="T">object type</typeparam>
        ''' <param name="inputFile">serialized xml file with object to deserialize</param>
        ''' <returns>deserialized object</returns>
        Public Shared Function Deserialize(Of T)(ByVal inputFile As String) As T

            Dim serializer As System.Xml.Serialization.XmlSerializer
            Dim res As Object
            Dim reader As TextReader = Nothing

            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Trace.Indent()
            Try

                ' Unlike Serialize, this is built for T, so the document's root element must be
                ' the one T is written with.
                serializer = New System.Xml.Serialization.XmlSerializer(GetType(T))
                reader = New StreamReader(inputFile)
                res = serializer.Deserialize(reader)
                reader.Close()
                reader.Dispose()

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                ' The serializer was built for T, so this CType only changes the static type of
                ' the result.
                Return CType(res, T)

            Catch ex As Exception
                Dim newJalralorEx As New BaseException("Une erreur est survenue durant la désérialisation XML d'un objet", ex)
                newJalralorEx.Data.Add("GetType(T)", GetType(T).ToString)
                newJalralorEx.Data.Add("inputFile", inputFile)
                ' As in the file overload of Serialize, the reader exists only if the failure came
                ' after StreamReader opened the file.
                If reader IsNot Nothing Then reader.Dispose()
                newJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Deserialize_Error_1)

                Trace.TraceError("Error : " & newJalralorEx.ToString)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Throw newJalralorEx

            End Try

        End Function

        ''' <summary>
        ''' Deserializes object from string 
        ''' </summary>
        ''' <typeparam name="T">object type</typeparam>
        ''' <param name="xmlString">serialized xml string with object to deserialize</param>
        ''' <returns>deserialized object</returns>
        Public Shared Function DeserializeString(Of T)(ByVal xmlString As String) As T

            Dim serializer As System.Xml.Serialization.XmlSerializer
            Dim res As Object
            Dim reader As Stream
            Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

            Trace.Indent()
            Try

                serializer = New System.Xml.Serialization.XmlSerializer(GetType(T))
                ' The text is encoded as UTF-8 bytes in a MemoryStream so that the same
                ' Stream-based Deserialize used for files can parse it.
                reader = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(xmlString))
                res = serializer.Deserialize(reader)
                reader.Close()
                reader.Dispose()

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Return CType(res, T)

            Catch ex As Exception
                Dim newJalralorEx As New BaseException("Une erreur est survenue durant la désérialisation XML d'un objet", ex)
                newJalralorEx.Data.Add("GetType(T)", GetType(T).ToString)
                ' The whole XML string is stored in Data, so it is printed in full in the logged
                ' error text.
                newJalralorEx.Data.Add("xmlString", xmlString)
                newJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Deserialize_Error_1)

                Trace.TraceError("Error : " & newJalralorEx.ToString)

                Trace.Unindent()
                Trace.WriteLine(String.Format("END : {0} : {1}", GetType(XmlFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

                Throw newJalralorEx

            End Try

        End Function

#End Region

    End Class

End Namespace
