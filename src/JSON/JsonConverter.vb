Imports System
Imports System.IO
Imports System.Globalization
Namespace JSON
''' <summary>
''' JSON serialization engine
''' </summary>
Public Class JsonConverter
#Region " Serialization "

    ''' <summary>
    ''' Serialize the public fields of the object to the Stream specified.
    ''' </summary>
    ''' <param name="output">Output stream to write the Serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    Public Shared Sub Serialize(ByVal output As Stream, ByVal instance As Object)
        ' Overloads without a prefix pass String.Empty, so every field name is used as it is.
        Serialize(output, instance, String.Empty)
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to the Stream specified.
    ''' </summary>
    ''' <param name="output">Output stream to write the Serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for seriaization</param>
    Public Shared Sub Serialize(ByVal output As Stream, ByVal instance As Object, ByVal fieldPrefix As String)
        Using writer As New JsonWriter(output)
            JsonSerializer.Serialize(writer, instance, fieldPrefix)
            ' Flush pushes buffered text to the caller's stream before the writer is disposed.
            writer.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to the file specified.
    ''' </summary>
    ''' <param name="file">File to write the serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    Public Shared Sub Serialize(ByVal file As String, ByVal instance As Object)
        Serialize(file, instance, String.Empty)
    End Sub


    ''' <summary>
    ''' Serialize the public fields of the object to the file specified, using the specified field prefix.
    ''' </summary>
    ''' <param name="file">File to write the serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for serialization</param>
    Public Shared Sub Serialize(ByVal file As String, ByVal instance As Object, ByVal fieldPrefix As String)
        ' Unlike the stream overloads, no explicit Flush is called here; the Using block disposes
        ' the writer when the write ends.
        Using writer As New JsonWriter(file)
            JsonSerializer.Serialize(writer, instance, fieldPrefix)
        End Using
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to a string.
    ''' </summary>
    ''' <param name="instance">Object to serialize</param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal instance As Object) As String
        Return Serialize(instance, String.Empty)
    End Function

    ''' <summary>
    ''' Serialize the public fields of the object to a string, using the specified field prefix.
    ''' </summary>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for serialization</param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal instance As Object, ByVal fieldPrefix As String) As String
        ' InvariantCulture makes the StringWriter format numbers written through its Write
        ' overloads with the same separators whatever the current culture is.
        Using output As New StringWriter(CultureInfo.InvariantCulture)
            Using writer As New JsonWriter(output)
                JsonSerializer.Serialize(writer, instance, fieldPrefix)
                ' The text is read while both writers are still open; leaving the Using blocks
                ' then disposes them.
                Return output.ToString()
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Serialize the public fields of the object to a string.
    ''' </summary>
    ''' <param name="output">Output stream to write the Serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    Public Shared Sub Serialize(ByVal output As Stream, ByVal instance As Object, ByVal callback As PreFieldSerializingDelegate)
        ' The callback overloads work like the plain ones and pass the callback on to
        ' JsonSerializer, which calls it before each field is written.
        Serialize(output, instance, String.Empty, callback)
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to a string, using the specified field prefix.
    ''' </summary>
    ''' <param name="output">Output stream to write the Serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for serialization</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    Public Shared Sub Serialize(ByVal output As Stream, ByVal instance As Object, ByVal fieldPrefix As String, ByVal callback As PreFieldSerializingDelegate)
        Using writer As New JsonWriter(output)
            JsonSerializer.Serialize(writer, instance, fieldPrefix, callback)
            ' Flush pushes buffered text to the caller's stream before disposal, as in the
            ' overload without a callback.
            writer.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to the file specified.
    ''' </summary>
    ''' <param name="file">File to write the serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    Public Shared Sub Serialize(ByVal file As String, ByVal instance As Object, ByVal callback As PreFieldSerializingDelegate)
        Serialize(file, instance, String.Empty, callback)
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to the file specified, using the specified field prefix.
    ''' </summary>
    ''' <param name="file">File to write the serialized object</param>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for serialization</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    Public Shared Sub Serialize(ByVal file As String, ByVal instance As Object, ByVal fieldPrefix As String, ByVal callback As PreFieldSerializingDelegate)
        Using writer As New JsonWriter(file)
            ' As in the file overload without a callback, only disposal ends the write.
            JsonSerializer.Serialize(writer, instance, fieldPrefix, callback)
        End Using
    End Sub

    ''' <summary>
    ''' Serialize the public fields of the object to a string.
    ''' </summary>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal instance As Object, ByVal callback As PreFieldSerializingDelegate) As String
        Return Serialize(instance, String.Empty, callback)
    End Function

    ''' <summary>
    ''' Serialize the public fields of the object to a string, using the specified field prefix.
    ''' </summary>
    ''' <param name="instance">Object to serialize</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for serialization</param>
    ''' <param name="callback">Callback that is fired before a field is serialized</param>
    ''' <returns></returns>
    Public Shared Function Serialize(ByVal instance As Object, ByVal fieldPrefix As String, ByVal callback As PreFieldSerializingDelegate) As String
        ' InvariantCulture keeps number formatting the same whatever the current culture is.
        Using output As New StringWriter(CultureInfo.InvariantCulture)
            Using writer As New JsonWriter(output)
                JsonSerializer.Serialize(writer, instance, fieldPrefix, callback)
                Return output.ToString()
            End Using
        End Using
    End Function

#End Region

#Region " Deserialization "

    ''' <summary>
    ''' Deserializes the data from the specified stream into a new object instance of the specified type.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="input">Stream to read data from</param>
    ''' <returns></returns>
    Public Shared Function Deserialize(Of T)(ByVal input As Stream) As T
        Return Deserialize(Of T)(input, String.Empty)
    End Function

    ''' <summary>
    ''' Deserializes the data from the specified stream into a new object instance of the specified type, accounting for the field prefix specified.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="input">Stream to read data from</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for deserialization</param>
    ''' <returns></returns>
    Public Shared Function Deserialize(Of T)(ByVal input As Stream, ByVal fieldPrefix As String) As T
        Using reader As New JsonReader(input)
            ' The result is computed before the Using block disposes the reader that wraps the
            ' caller's stream.
            Return JsonDeserializer.Deserialize(Of T)(reader, fieldPrefix)
        End Using
    End Function

    ''' <summary>
    ''' Deserializes the data from the specified file into a new object instance of the specified type.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="file">File to read data from</param>
    ''' <returns></returns>
    Public Shared Function DeserializeFromFile(Of T)(ByVal file As String) As T
        Return DeserializeFromFile(Of T)(file, String.Empty)
    End Function

    ''' <summary>
    ''' Deserializes the data from the specified file into a new object instance of the specified type, accounting for the field prefix specified.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="file">File to read data from</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for deserialization</param>
    ''' <returns></returns>
    Public Shared Function DeserializeFromFile(Of T)(ByVal file As String, ByVal fieldPrefix As String) As T
        ' FileMode.Open with read access means a missing file throws before any parsing starts,
        ' and the file is never created or changed.
        Using reader As New JsonReader(New FileStream(file, FileMode.Open, FileAccess.Read))
            Return JsonDeserializer.Deserialize(Of T)(reader, fieldPrefix)
        End Using
    End Function

    ''' <summary>
    ''' Deserializes the specified JSON string into a new object instance of the specified type.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="json">Json data to deserialize from</param>
    ''' <returns></returns>
    Public Shared Function Deserialize(Of T)(ByVal json As String) As T
        Return Deserialize(Of T)(json, String.Empty)
    End Function

    ''' <summary>
    ''' Deserializes the specified JSON string into a new object instance of the specified type, accounting for the field prefix specified.
    ''' </summary>
    ''' <typeparam name="T">Type of object to deserialize into</typeparam>
    ''' <param name="json">Json data to deserialize from</param>
    ''' <param name="fieldPrefix">Field prefix that is needed for deserialization</param>
    ''' <returns></returns>
    Public Shared Function Deserialize(Of T)(ByVal json As String, ByVal fieldPrefix As String) As T
        ' StringReader throws ArgumentNullException when json is Nothing.
        Using input As New StringReader(json)
            Using reader As New JsonReader(input)
                Return JsonDeserializer.Deserialize(Of T)(reader, fieldPrefix)
            End Using
        End Using
    End Function


#End Region

End Class
End Namespace
