' Stand-in for ADODB (Connection, Recordset, Field; the Windows database engine, not to be had).
' A table's rows are kept in an XML file beside the database path, named "<database>.<table>.xml";
' a field's column is made when a value is first given to it. Under Mono, CreateObject("ADODB.Connection")
' finds these classes by their full names.
Imports System.IO

Namespace Global.ADODB
    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adVarWChar = 202
    End Enum

    Public Class Connection
        Friend DataSource As String
        Private myPending As List(Of Recordset)

        Public Sub Open(ByVal connectionString As String)
            For Each part As String In connectionString.Split(";"c)
                Dim pair As String() = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then DataSource = pair(1).Trim()
            Next
            If String.IsNullOrEmpty(DataSource) Then Throw New ArgumentException("No Data Source in the connection string")
        End Sub

        Public Sub BeginTrans()
            myPending = New List(Of Recordset)
        End Sub

        Public Sub CommitTrans()
            For Each rs As Recordset In myPending
                rs.Save()
            Next
            myPending = Nothing
        End Sub

        ''' <summary>Closing drops whatever an open transaction has not committed.</summary>
        Public Sub Close()
            myPending = Nothing
        End Sub

        ' Saves at once outside a transaction, else at CommitTrans.
        Friend Sub Changed(ByVal rs As Recordset)
            If myPending Is Nothing Then
                rs.Save()
            ElseIf Not myPending.Contains(rs) Then
                myPending.Add(rs)
            End If
        End Sub
    End Class

    Public Class Field
        Private ReadOnly myRow As DataRow
        Private ReadOnly myName As String

        Friend Sub New(ByVal row As DataRow, ByVal name As String)
            myRow = row
            myName = name
        End Sub

        Public Property Value As Object
            Get
                If Not myRow.Table.Columns.Contains(myName) OrElse myRow.IsNull(myName) Then Return Nothing
                Return myRow(myName)
            End Get
            Set(ByVal v As Object)
                If Not myRow.Table.Columns.Contains(myName) Then
                    myRow.Table.Columns.Add(myName, If(v Is Nothing OrElse TypeOf v Is DBNull, GetType(String), v.GetType()))
                End If
                myRow(myName) = If(v, DBNull.Value)
            End Set
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                If Not myRow.Table.Columns.Contains(myName) Then Return DataTypeEnum.adVarWChar
                Select Case System.Type.GetTypeCode(myRow.Table.Columns(myName).DataType)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte : Return DataTypeEnum.adInteger
                    Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal : Return DataTypeEnum.adDouble
                    Case TypeCode.DateTime : Return DataTypeEnum.adDate
                    Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                    Case Else : Return DataTypeEnum.adVarWChar
                End Select
            End Get
        End Property
    End Class

    Public Class Recordset
        Private myConnection As Connection
        Private myTable As DataTable
        Private myFile As String
        Private myNewRow As DataRow

        Public Sub Open(ByVal source As Object, ByVal activeConnection As Object, ByVal cursorType As CursorTypeEnum, ByVal lockType As LockTypeEnum)
            myConnection = CType(activeConnection, Connection)
            Dim table As String = CStr(source)
            myFile = myConnection.DataSource & "." & table & ".xml"
            myTable = New DataTable(table)
            If File.Exists(myFile) Then myTable.ReadXml(myFile)
        End Sub

        Public Sub AddNew()
            myNewRow = myTable.NewRow()
        End Sub

        Public ReadOnly Property Fields(ByVal name As String) As Field
            Get
                Return New Field(myNewRow, name)
            End Get
        End Property

        Public Sub Update()
            myTable.Rows.Add(myNewRow)
            myConnection.Changed(Me)
        End Sub

        Public Sub Close()
        End Sub

        Friend Sub Save()
            myTable.WriteXml(myFile, XmlWriteMode.WriteSchema)
        End Sub
    End Class
End Namespace
