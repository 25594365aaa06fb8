Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary

Imports Jalralor.Common.Exceptions
Imports System.Text
Imports System.IO.Compression
Imports Jalralor.Common.Reflection

Namespace Runtime.Serialization

	''' <summary>
	''' A Shared-only wrapper around the framework BinaryFormatter. Serialize chains base64 to byte
	''' array to stream, and Deserialize chains base64 to byte array to stream. Each layer wraps
	''' unexpected failures in a BaseException carrying its own error number. A BaseException coming
	''' up from an inner overload is rethrown unchanged by the base64 and byte-array layers, so the
	''' caller sees the number of the innermost layer that failed.
	''' </summary>
	Public NotInheritable Class BinaryFormatter

#Region " Codes Erreur  "
		''' <summary>
		''' Each wrapping catch sets one of these numbers: Error_1 for the base64 layer, Error_2 for
		''' the byte-array layer and Error_3 for the stream layer. Serialize_Error_3 is shared by
		''' both stream overloads and by both of their catch branches.
		''' </summary>
		Private Enum enuExceptionNumber As Integer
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
		''' The private constructor blocks instantiation, so every member is called through the
		''' type.
		''' </summary>
		Private Sub New()
		End Sub

#Region "Base 64 Serialization"

		''' <summary>
		''' Sérialise un objet en 64base.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="value">objet à sérialiser.</param>
		''' <param name="base64SerializedObject">objet sérialisé en base64</param>
		''' <remarks>Cette méthode utilise un <seealso cref="MemoryStream">System.IO.MemoryStream</seealso> afin de sérialiser l'objet, puis de le convertir en base64.</remarks>
		Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, ByRef base64SerializedObject As String)
			' Stays Nothing until the byte-array overload fills it through its ByRef parameter.
			Dim serializedObject As Byte() = Nothing

			' BEGIN and Indent are paired with Unindent and END on the success path and on the
			' wrapping catch path.
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' If this call fails, it has already thrown a BaseException numbered
				' Serialize_Error_2 or Serialize_Error_3, which the first catch passes on
				' untouched.
				Serialize(Of T)(value, serializedObject)

				' Base64 turns every 3 bytes into 4 characters, padded, so a 10-byte payload
				' becomes 16 characters.
				base64SerializedObject = System.Convert.ToBase64String(serializedObject)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oJalralorEx As BaseException
				' Rethrow keeps the inner error number and the original stack trace.
				Throw

			Catch oEx As Exception
				' Only failures raised in this method itself reach this branch, such as one from
				' ToBase64String.
				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_1)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			End Try


		End Sub

		''' <summary>
		''' Sérialise un objet en tableau d'octets.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="value">objet à sérialiser.</param>
		''' <param name="serializedObject">objet sérialisé</param>
		''' <remarks>Cette méthode utilise un <seealso cref="MemoryStream">System.IO.MemoryStream</seealso> afin de sérialiser l'objet.</remarks>
		Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As Byte())

			Dim memoryStream As MemoryStream = Nothing

			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' Declared outside the Try so the Finally block can close it.
				memoryStream = New MemoryStream
				Serialize(Of T)(value, memoryStream)
				' Serialize leaves the position at the end of the written data. Without rewinding,
				' Read would copy nothing and the array would stay all zeros.
				memoryStream.Position = 0

				' The array is sized to the exact stream length. A length of 0 gives ReDim (-1),
				' which is an empty array.
				ReDim serializedObject(CInt(memoryStream.Length) - 1)
				' A single Read suffices because a MemoryStream hands back all remaining bytes up
				' to the requested count.
				memoryStream.Read(serializedObject, 0, CInt(memoryStream.Length))

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oJalralorEx As BaseException
				Throw

			Catch oEx As Exception
				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_2)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			Finally
				' The guard keeps the Finally block from failing when the stream was never
				' created.
				If memoryStream IsNot Nothing Then
					memoryStream.Close()
				End If

			End Try


		End Sub

		''' <summary>
		''' Sérialise un objet.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="value">objet à sérialiser.</param>
		''' <param name="serializedObject">objet sérialisé</param>
		Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As MemoryStream)


			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' A new framework formatter is created on each call, so calls share no formatter
				' state.
				Dim oNetBinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
				' Simple style records assemblies by name without version, which lets a reader
				' running other assembly versions bind the types. Deserialize relies on this.
				oNetBinaryFormatter.AssemblyFormat = FormatterAssemblyStyle.Simple
				' Writes at the stream's current position and leaves the stream open and
				' unrewound. The byte-array overload rewinds it afterwards.
				oNetBinaryFormatter.Serialize(serializedObject, value)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oEx As System.Runtime.Serialization.SerializationException

				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_3)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			Catch oEx As Exception
				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_3)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			End Try

		End Sub

		''' <summary>
		''' Sérialise un objet.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="value">objet à sérialiser.</param>
		''' <param name="serializedObject">objet sérialisé</param>
		Public Overloads Shared Sub Serialize(Of T)(ByVal value As T, ByRef serializedObject As GZipStream)


			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' Same steps as the MemoryStream overload. The GZipStream must be in compress
				' mode, and the caller must close it to complete the compressed data.
				Dim oNetBinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
				oNetBinaryFormatter.AssemblyFormat = FormatterAssemblyStyle.Simple
				' The formatter writes uncompressed bytes, and the GZipStream compresses them as
				' they pass through.
				oNetBinaryFormatter.Serialize(serializedObject, value)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oEx As System.Runtime.Serialization.SerializationException

				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_3)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			Catch oEx As Exception
				Dim oNewJalralorEx As New BaseException("Une exception est survenue durant la sérialisation d'un objet", oEx)
				oNewJalralorEx.ErrorNumber = CInt(enuExceptionNumber.Serialize_Error_3)

				Trace.TraceError("Error : " & oNewJalralorEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewJalralorEx

			End Try

		End Sub

		''' <summary>
		''' Désérialise un objet à partir d'une chaine base64 créée avec la fonction de sérialisation d'un objet.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="deserializedObject">objet désérialisé.</param>
		''' <param name="base64SerializedObject">sérialized object string.</param>
		Public Overloads Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, _
													  ByVal base64SerializedObject As String)

			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' Invalid base64 raises a FormatException, and a Nothing string raises an
				' ArgumentNullException. Both are wrapped below as Deserialize_Error_1.
				Dim oSerializedObject As Byte() = System.Convert.FromBase64String(base64SerializedObject)

				' Failures below arrive already wrapped as BaseException and are rethrown
				' unchanged by the first catch.
				Deserialize(Of T)(deserializedObject, oSerializedObject)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oEaiEx As BaseException
				Throw

			Catch oEx As Exception
				Dim oNewEaiEx As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oEx)
				oNewEaiEx.ErrorNumber = CInt(enuExceptionNumber.Deserialize_Error_1)

				Trace.TraceError("Error : " & oNewEaiEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewEaiEx

			End Try

		End Sub

		''' <summary>
		''' Désérialise un objet.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="deserializedObject">objet désérialisé.</param>
		''' <param name="serializedObject">objet sérialisé.</param>
		Public Overloads Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, _
															ByVal serializedObject As Byte())


			Dim memoryStream As MemoryStream = Nothing

			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try

				' The stream reads straight over the given array. A Nothing array fails here and
				' is wrapped as Deserialize_Error_2.
				memoryStream = New MemoryStream(serializedObject)

				' The stream overload closes this stream in its own Finally. The later Close is
				' then a second call, which has no effect on a MemoryStream.
				Deserialize(Of T)(deserializedObject, memoryStream)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

			Catch oEaiEx As BaseException
				Throw

			Catch oEx As Exception
				Dim oNewEaiEx As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oEx)
				oNewEaiEx.ErrorNumber = CInt(enuExceptionNumber.Deserialize_Error_2)

				Trace.TraceError("Error : " & oNewEaiEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewEaiEx

			Finally
				If memoryStream IsNot Nothing Then
					memoryStream.Close()
				End If

			End Try

		End Sub

		''' <summary>
		''' Désérialise un objet.
		''' </summary>
		''' <typeparam name="T"></typeparam>
		''' <param name="deserializedObject"></param>
		''' <param name="serializedObject"></param>
		Public Overloads Shared Sub Deserialize(Of T)(ByRef deserializedObject As T, _
															ByVal serializedObject As MemoryStream)

			' Creation d'un système de formattage binaire.
			Dim oBinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

			' The resolver handler is attached only for the length of this call and is detached in
			' Finally, so other resolutions in the process are unaffected afterwards.
			Trace.WriteLine(String.Format("BEGIN : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodInfo.GetCurrentMethod.ToString))

			Trace.Indent()
			Try


				'-------------------------------------------------------------------------------------------------------------------------------
				'   Permet la résolution automatique des erreurs de version.                                                                    '
				'-------------------------------------------------------------------------------------------------------------------------------
				AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Common.Reflection.Assembly.AssemblyResolve			  'Résolution des versions de DLLs avec Exe Amont.

				'Initialisation du dépilement.
				serializedObject.Position = 0

				'Je donne mon objet à désérialiser.
				Dim oDeserializedObject As Object
				' Matches the Simple style used when writing, so recorded names carry no version
				' to mismatch.
				oBinaryFormatter.AssemblyFormat = FormatterAssemblyStyle.Simple

				' Every type named in the payload goes through this binder. A rejected type raises
				' a SerializationException, and the whole call fails as Deserialize_Error_3.
				oBinaryFormatter.Binder = New WeakToStrongNameBinder

				' Reads from position 0, which was set just above, whatever position the caller
				' left the stream at.
				oDeserializedObject = oBinaryFormatter.Deserialize(serializedObject)

				'Cast du retour dans le type générique de la fonction.
				deserializedObject = CType(oDeserializedObject, T)

				' If the payload holds another type, the CType cast above throws an
				' InvalidCastException, which is caught below.
				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))


			Catch oEx As Exception
				' This layer has no separate BaseException catch. A BaseException thrown during
				' resolution, numbered -1, is therefore wrapped again here with
				' Deserialize_Error_3.
				Dim oNewEaiEx As New BaseException("Une exception est survenue durant la désérialisation d'un objet", oEx)
				oNewEaiEx.ErrorNumber = CInt(enuExceptionNumber.Deserialize_Error_3)

				Trace.TraceError("Error : " & oNewEaiEx.ToString)

				Trace.Unindent()
				Trace.WriteLine(String.Format("END : {0} : {1}", GetType(BinaryFormatter).ToString(), System.Reflection.MethodBase.GetCurrentMethod().ToString()))

				Throw oNewEaiEx

			Finally

				' The caller's stream is closed on success as well as on failure, so it cannot be
				' reused after this call.
				serializedObject.Close()

				'---------------------------------------------------------------------------------------------------------------------------------
				'   Déréférencement de gestion des versions automatique.                                                                            '
				'---------------------------------------------------------------------------------------------------------------------------------
				RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Jalralor.Common.Reflection.Assembly.AssemblyResolve		    'Déréférencement de résolution des versions de DLLs avec Exe Amont.

			End Try


		End Sub

#End Region

	End Class

	''' <summary>
	''' Maps each type name in the payload to a loaded Type and refuses any type outside the
	''' IsAllowed list.
	''' </summary>
	Class WeakToStrongNameBinder
		Inherits SerializationBinder
		''' <summary>
		''' Returns the bound type or throws; it never returns Nothing.
		''' </summary>
		Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
			Dim foundType As Type = Nothing
			Try
				Dim assName As String = assemblyName.Split(","c)(0)
				Dim ass As System.Reflection.Assembly = System.Reflection.Assembly.Load(assName)
				' Any load or lookup failure is swallowed, leaving foundType as Nothing for the
				' fallback below.
				foundType = ass.GetType(typeName)
			Catch ex As Exception
			End Try
			'Type cherché par son nom complet si le nom court ne l'a pas trouvé, puis refusé s'il n'est pas dans la liste des types autorisés.
			If foundType Is Nothing Then foundType = Type.GetType(typeName & ", " & assemblyName, False)
			' Both paths funnel through IsAllowed, so a type found by the short-name load is
			' filtered the same way as one found by the full name.
			If foundType Is Nothing OrElse Not IsAllowed(foundType) Then Throw New SerializationException("Type non autorisé : " & typeName & ", " & assemblyName)
			Return foundType

		End Function

		''' <summary>
		''' Types que portent les messages du programme : ses propres classes, toute exception (exceptions internes)
		''' avec les erreurs d'une SqlException, et de mscorlib les collections, énumérations, Guid, Version et MemoryStream qu'ils contiennent.
		''' </summary>
		Private Shared Function IsAllowed(ByVal foundType As Type) As Boolean
			' Arrays are judged by their element type. For example, String()() recurses twice down
			' to String.
			If foundType.IsArray Then Return IsAllowed(foundType.GetElementType())
			' Every generic argument must pass on its own. Dictionary(Of String, Object) is
			' refused because Object comes from mscorlib yet matches none of the rules below.
			For Each argumentType As Type In foundType.GetGenericArguments()
				If Not IsAllowed(argumentType) Then Return False
			Next
			' Any Exception subclass from any assembly is accepted, as is any type whose assembly
			' simple name starts with "Jalralor" in any letter case.
			If GetType(Exception).IsAssignableFrom(foundType) OrElse foundType.Assembly.GetName().Name.StartsWith("Jalralor", StringComparison.OrdinalIgnoreCase) Then Return True
			' These two SQL client types are accepted by exact identity only; other types from
			' that assembly fall through to the mscorlib check and are refused.
			If foundType Is GetType(System.Data.SqlClient.SqlError) OrElse foundType Is GetType(System.Data.SqlClient.SqlErrorCollection) Then Return True
			' Past this point, a type that does not come from the assembly of Object is refused.
			If foundType.Assembly IsNot GetType(Object).Assembly Then Return False
			' Within mscorlib, Int32 passes as a primitive. DateTime and Decimal are refused
			' because they are not primitives and are not in the explicit list.
			Return foundType.IsPrimitive OrElse foundType.IsEnum OrElse foundType Is GetType(String) OrElse foundType Is GetType(Guid) OrElse foundType Is GetType(Version) OrElse foundType Is GetType(MemoryStream) _
				OrElse foundType.Namespace = "System.Collections" OrElse foundType.Namespace = "System.Collections.Generic" OrElse foundType.Namespace = "System.Collections.ObjectModel"
		End Function

	End Class

End Namespace
