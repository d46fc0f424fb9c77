Imports System.Reflection
Namespace JSON.Extenstions
''' <summary>
''' Reads field values for serialization, turning enums into their numbers.
''' </summary>
Module FieldInfoMethods
    Private ReadOnly m_nullableType As Type = GetType(Nullable(Of ))

    ''' <summary>
    ''' Returns the value of the field, properly processing it based on the 
    ''' type. (For example, translates enumerations to their values for serialization)
    ''' </summary>
    ''' <param name="field"></param>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Friend Function GetValue(ByVal field As FieldInfo, ByVal obj As Object) As Object
        Dim fieldValue As Object = field.GetValue(obj)
        Dim isEnum As Boolean = field.FieldType.IsEnum
        ' A nullable enum is only unwrapped when it has a value; a null one is returned as
        ' Nothing.
        If (field.FieldType.IsGenericType AndAlso field.FieldType.GetGenericTypeDefinition() Is m_nullableType AndAlso fieldValue IsNot Nothing) Then
            isEnum = Nullable.GetUnderlyingType(field.FieldType).IsEnum()
        End If

        If (isEnum AndAlso fieldValue IsNot Nothing) Then
            ' The "d" format gives the enum's numeric value as text. For example, a member with
            ' value 3 becomes 3. Values outside the Int32 range throw OverflowException.
            Return Integer.Parse(CType(fieldValue, [Enum]).ToString("d"))
        Else
            Return fieldValue
        End If
    End Function
End Module
End Namespace
