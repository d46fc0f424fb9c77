Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.IO

Module NOXnt


    'Absolut zwingend ist das Read UTF-8 für Umlaute
    Public Function NTGetXMLStringFromMdbTableRecord(ByVal databaseName As String, ByVal recordSource As String) As String
        Dim fs As FileStream
        Dim TextOfTheFile As String


        Dim dst As System.Data.DataSet = New System.Data.DataSet
        Dim ObDBConnection As OleDbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databaseName)
        Dim dsAdapter As System.Data.OleDb.OleDbDataAdapter
        dsAdapter = New System.Data.OleDb.OleDbDataAdapter(recordSource, ObDBConnection)
        dsAdapter.Fill(dst, "NOX")
        dst.WriteXml("tmp.xml")

        fs = New FileStream("tmp.xml", FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim oStreamReader As New System.IO.StreamReader(fs, System.Text.Encoding.UTF8)
        TextOfTheFile = oStreamReader.ReadToEnd()
        oStreamReader.Close()
        fs.Close()
        Kill("tmp.xml")
        Return TextOfTheFile
    End Function


    Public Function NTTestADO() As Boolean
        Try
            Dim con As ADODB.Connection = Nothing
            Dim rs As ADODB.Recordset = Nothing

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function NTConvertXML2MdbTable(ByVal databaseName As String, ByVal table As String, ByVal newID As Integer) As String

        Dim ds As System.Data.DataSet
        ds = New System.Data.DataSet
        Dim Dc As DataColumn
        Dim r As DataRow
        Dim i As Integer = 0
        Dim sInfo As String = ""
        Dim b As Boolean

        Dim SrcType As String = "Unknown"
        Try
            Dim con As ADODB.Connection
            Dim rs As ADODB.Recordset
            con = CType(CreateObject("ADODB.Connection"), ADODB.Connection)
            rs = CType(CreateObject("ADODB.Recordset"), ADODB.Recordset)

            con.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databaseName)
            con.BeginTrans()
            rs.Open(table, con, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


            'lets load the XML 
            ds.ReadXml(table & ".xml", System.Data.XmlReadMode.Auto)
            For Each r In ds.Tables(0).Rows
                rs.AddNew()
                For Each Dc In ds.Tables(0).Columns
                    If Dc.ColumnName = "ID" And newID > -1 Then
                        rs.Fields("ID").Value = newID
                    Else
                        Try
                            Try
                                b = r.IsNull(Dc.Ordinal)
                                SrcType = r.Item(Dc.Ordinal).GetType.Name
                            Catch ex As Exception
                                b = True
                                SrcType = "Unknown"
                            End Try

                            If Not b Then
                                rs.Fields(Dc.ColumnName).Value = r.Item(Dc.Ordinal).ToString
                            End If
                        Catch ex As Exception
                            If Len(sInfo) = 0 Then sInfo &= "Exception Row: " & i & " Col:" & Dc.Ordinal & " DBCol:" & Dc.ColumnName & " DBType:" & CInt(rs.Fields(Dc.ColumnName).Type) & " XMLIsNull:" & b & " XMLType:" & SrcType & " Exc:" & ex.ToString & vbNewLine
                        End Try
                    End If
                Next

                i += 1
                If CInt(rs.Fields("ID").Value) = 0 Then rs.Fields("ID").Value = newID
                rs.Update()
            Next
            rs.Close()
            con.CommitTrans()
            con.Close()
        Catch ex As Exception
            sInfo &= "Exception Row: " & i & " " & ex.ToString & vbNewLine
        End Try
        Return sInfo
    End Function

    Public Sub NTConvertMdbTable2XML(ByVal databaseName As String, ByVal recordSource As String, ByVal fileNameXML As String)
        Try

            Dim ds As DataSet = New DataSet

            Dim ObDBConnection As OleDbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & databaseName)
            Dim daDataAdapter As OleDbDataAdapter
            daDataAdapter = New OleDbDataAdapter(recordSource, ObDBConnection)
            daDataAdapter.Fill(ds, "NOX")
            ds.WriteXml(fileNameXML & ".xml")
        Catch ex As Exception
            MsgBox("Error generating XML file:" & ex.ToString)
        End Try

    End Sub


End Module
