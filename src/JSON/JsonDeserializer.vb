Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Collections

Imports EvreFen.JSON.Exceptions
Imports EvreFen.JSON.Extenstions

Namespace JSON
''' <summary>
''' Reads JSON from a JsonReader and builds values by walking the requested target type, recursing
''' into lists, dictionaries and objects.
''' </summary>
Public Class JsonDeserializer
    Private ReadOnly m_reader As JsonReader
    Private ReadOnly m_fieldPrefix As String
    ''' <summary>
    ''' Cached here so the IEnumerable test in DeserializeValue does not look up the type on every
    ''' call.
    ''' </summary>
    Private Shared ReadOnly m_iEnumerableType As Type = GetType(IEnumerable)

    ''' <summary>
    ''' Constructs the JsonDeserializer with the specified Json Reader.
    ''' </summary>
    ''' <param name="reader"></param>
    Public Sub New(ByVal reader As JsonReader)
        ' An empty prefix matches every field name, because any string starts with the empty
        ' string.
        Me.New(reader, String.Empty)
    End Sub

    ''' <summary>
    ''' Constructs the JsonDeserializer with the specified Json Reader and the specified field prefix.
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <param name="fieldPrefix"></param>
    Public Sub New(ByVal reader As JsonReader, ByVal fieldPrefix As String)
        m_reader = reader
        m_fieldPrefix = fieldPrefix
    End Sub

    ''' <summary>
    ''' Deserializes an object using the Json Stream Reader.
    ''' </summary>
    ''' <typeparam name="T">Type to deserialize into</typeparam>
    ''' <param name="reader">Json Stream reader for reading input</param>
    ''' <returns>Type instance with values according to the json input</returns>
    Public Shared Function Deserialize(Of T)(ByVal reader As JsonReader) As T
        Return Deserialize(Of T)(reader, String.Empty)
    End Function

    ''' <summary>
    ''' Deserializes an object using the Json Stream Reader and the specified field prefix.
    ''' </summary>
    ''' <typeparam name="T">Type to deserialize into</typeparam>
    ''' <param name="reader">Json Stream reader for reading input</param>
    ''' <param name="fieldPrefix">Prefix required on members to serialize</param>
    ''' <returns>Type instance with values according to the json input</returns>
    Public Shared Function Deserialize(Of T)(ByVal reader As JsonReader, ByVal fieldPrefix As String) As T
        Dim deserializer As New JsonDeserializer(reader, fieldPrefix)
        ' The target type drives the whole parse, so the JSON shape must match T's fields and
        ' member types.
        Return CType(deserializer.DeserializeValue(GetType(T)), T)
    End Function

    ''' <summary>
    ''' Checks to see if the type is an implementation of IDictionary
    ''' </summary>
    ''' <param name="type">Type to check</param>
    ''' <returns></returns>
    Private Function IsDictionary(ByVal type As Type) As Boolean
        ' Only the closed forms of Dictionary(Of ,) and IDictionary(Of ,) count here; other
        ' dictionary types fall through to the IEnumerable branch and are read as lists.
        If type Is Nothing Then Return False
        If type.IsGenericType Then Return ((type.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,))) _
        OrElse (type.GetGenericTypeDefinition() Is GetType(IDictionary(Of ,))))
        Return False
    End Function

    ''' <summary>
    ''' Deserializes an object from the Json stream, based on the specified type.
    ''' </summary>
    ''' <param name="type">Type of object to deserialize</param>
    ''' <returns></returns>
    Private Function DeserializeValue(ByVal type As Type) As Object
        ' skip any verbose characters
        m_reader.SkipWhiteSpaces()
        ' process the type
        Dim isNullable As Boolean = False
        ' A Nullable(Of X) is read as X, and the flag tells the reader that null is also allowed;
        ' String, Char, enums and Object never get the flag.
        If type.IsGenericType AndAlso (type.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then
            isNullable = True
            type = Nullable.GetUnderlyingType(type)
        End If

        ' The order of these checks matters: String and dictionaries also implement IEnumerable,
        ' so they must be tested before the list branch or they would be parsed as arrays.
        If type Is GetType(Int32) Then
            Return m_reader.ReadInt32(isNullable)
        ElseIf type Is GetType(UInt32) Then
            Return m_reader.ReadUInt32(isNullable)
        ElseIf type Is GetType(Int64) Then
            Return m_reader.ReadInt64(isNullable)
        ElseIf type Is GetType(UInt64) Then
            Return m_reader.ReadUInt64(isNullable)
        ElseIf type Is GetType(Int16) Then
            Return m_reader.ReadInt16(isNullable)
        ElseIf type Is GetType(UInt16) Then
            Return m_reader.ReadUInt16(isNullable)
        ElseIf type Is GetType(String) Then
            Return m_reader.ReadString()
        ElseIf type Is GetType(Double) Then
            Return m_reader.ReadDouble(isNullable)
        ElseIf type Is GetType(DateTime) Then
            Return m_reader.ReadDateTime(isNullable)
        ElseIf IsDictionary(type) Then
            Return DeserializeDictionary(type)
        ElseIf m_iEnumerableType.IsAssignableFrom(type) Then
            Return DeserializeList(type)
        ElseIf type Is GetType(Char) Then
            Return m_reader.ReadChar()
        ElseIf type Is GetType(Boolean) Then
            Return m_reader.ReadBool(isNullable)
        ElseIf type.IsEnum Then
            Return m_reader.ReadEnum(type)
        ElseIf type Is GetType(Single) Then
            Return m_reader.ReadFloat(isNullable)
        ElseIf type Is GetType(Decimal) Then
            Return m_reader.ReadDecimal(isNullable)
        ElseIf type Is GetType(Object) Then
            Return m_reader.ReadObject()
        Else
            ' Any type not matched above is treated as a JSON object whose keys map to its fields.
            Return ParseObject(type)
        End If

    End Function

    ''' <summary>
    ''' Deserializes a List type.
    ''' </summary>
    ''' <param name="listType">Type of object to deserialize</param>
    ''' <returns></returns>
    Private Function DeserializeList(ByVal listType As Type) As Object
        ' json lists start and end with []
        m_reader.SkipWhiteSpaces()
        ' check for null
        ' start of array
        If Not m_reader.Peek = "["c Then
            ' Anything other than '[' is only accepted as the literal null.
            m_reader.AssertAndConsumeNull()
            Return Nothing
        End If
        m_reader.AssertAndConsume("["c)
        Dim itemType As Type = TypeMethods.GetListItemType(listType)
        ' CreateContainer sets isSpecial by reference; when True, the list type is built at the
        ' end from the filled container.
        Dim isSpecial As Boolean
        Dim container As IList = TypeMethods.CreateContainer(listType, itemType, isSpecial)

        ' skip any verbose characters
        m_reader.SkipWhiteSpaces()
        ' check if there are any items
        ' An empty array still goes through the conversion below.
        If m_reader.Peek() = "]"c Then
            m_reader.Read()
        Else
            ' walk the array and deserialize the items
            While True
                ' Each item is read with the element type, so nested lists and objects recurse through
                ' DeserializeValue.
                container.Add(DeserializeValue(itemType))
                m_reader.SkipWhiteSpaces()
                If m_reader.AssertNextIsDelimiterOrSeparator("]"c) Then Exit While
            End While
        End If
        ' Convert ArrayList to array
        If listType.IsArray Then
            ' An array cannot grow while parsing, so the items are collected first and then copied
            ' into an array of the element type.
            Return ListMethods.ToArray(container, itemType)
        ElseIf isSpecial Then
            ' Needs a public instance constructor that takes exactly the container's runtime type;
            ' the filled container is handed to it.
            Dim ci = listType.GetConstructor(BindingFlags.Public Or BindingFlags.Instance, Nothing, New Type() {container.GetType()}, Nothing)
            Return ci.Invoke(New Object() {container})
        End If
        Return container
    End Function

    ''' <summary>
    ''' Deserializes a dictionary type.
    ''' (Currently a base IDictionary [Hash] is created.
    ''' </summary>
    ''' <param name="dictType">Type of object to deserialize</param>
    ''' <returns></returns>
    Private Function DeserializeDictionary(ByVal dictType As Type) As IDictionary
        ' create the dictionary, key type, value type
        Dim type As Type = GetType(Dictionary(Of ,))
        Dim genericArgs As Type() = dictType.GetGenericArguments()
        ' create the generic type with the dictionary
        Dim containerType As Type = type.MakeGenericType(genericArgs)
        ' The result is always a Dictionary(Of K, V) built from the requested type's own key and
        ' value types, even when IDictionary(Of K, V) was asked for.
        Dim container As IDictionary = TryCast(Activator.CreateInstance(containerType), IDictionary)
        ' ensure that we have an opening paramete
        m_reader.SkipWhiteSpaces()
        ' check for null
        If Not m_reader.Peek() = "{"c Then
            ' Anything other than '{' is only accepted as the literal null.
            m_reader.AssertAndConsumeNull()
            Return Nothing
        End If
        m_reader.AssertAndConsume("{"c)

        ' skip any verbose characters
        m_reader.SkipWhiteSpaces()
        If m_reader.Peek() = "}"c Then
            ' read through the brace and exit
            m_reader.Read()
            Return container
        End If
        ' walk the dictionary
        While (True)
            ' Move to the beginning of the next key
            m_reader.SkipWhiteSpaces()
            ' deserialize the key
            Dim key As Object = DeserializeValue(genericArgs(0))
            ' assert the key value delimiter and consume it
            m_reader.SkipWhiteSpaces()
            ' Keys and values must be separated by a colon, with optional whitespace on either
            ' side.
            m_reader.AssertAndConsume(":"c)
            ' deserialize the value
            m_reader.SkipWhiteSpaces()
            ' A key that repeats in the input makes the Add below throw ArgumentException.
            Dim value As Object = DeserializeValue(genericArgs(1))
            ' add the key value pair to the dictionary
            container.Add(key, value)
            ' check to see if there are more key-value pairs
            m_reader.SkipWhiteSpaces()
            ' if more data, read through the comma
            If m_reader.AssertNextIsDelimiterOrSeparator("}"c) Then Exit While
        End While
        Return container
    End Function

    ''' <summary>
    ''' Deserializes an object from the Json stream by creating an instance of the type
    ''' and setting its fields.
    ''' </summary>
    ''' <param name="type">Type of object to deserialize</param>
    ''' <returns></returns>
    Private Function ParseObject(ByVal type As Type) As Object
        ' json objects begin and end with { and }
        If Not m_reader.Peek = "{"c Then
            m_reader.AssertAndConsumeNull()
            Return Nothing
        End If
        m_reader.AssertAndConsume("{"c)

        ' The type needs a constructor with no parameters; it is invoked before any field is read.
        Dim ctor As ConstructorInfo = TypeMethods.GetDefaultConstructor(type)
        Dim instance As Object = ctor.Invoke(Nothing)

        ' An empty object keeps the constructor's values.
        m_reader.SkipWhiteSpaces()
        If m_reader.Peek() = "}"c Then
            m_reader.Read()
            Return instance
        End If
        While True
            Dim fieldName As String
            Dim field As FieldInfo
            ' Move to the beginning of the next field
            m_reader.SkipWhiteSpaces()
            ' get the name of the field
            fieldName = m_reader.ReadString()
            ' just fix the field and field name here
            If Not fieldName.StartsWith(m_fieldPrefix) Then
                fieldName = m_fieldPrefix & fieldName
            End If
            field = TypeMethods.FindField(type, fieldName)
            ' assert the name value delimiter and consume it
            m_reader.SkipWhiteSpaces()
            m_reader.AssertAndConsume(":"c)
            m_reader.SkipWhiteSpaces()
            ' The value is read using the field's declared type. Because instance is held as
            ' Object, a structure is changed in its boxed copy, which is also the object returned.
            field.SetValue(instance, DeserializeValue(field.FieldType))
            m_reader.SkipWhiteSpaces()
            If m_reader.AssertNextIsDelimiterOrSeparator("}"c) Then Exit While
        End While
        Return instance
    End Function
End Class
End Namespace
