''' <summary>
''' The program's data class: one open PostgreSQL connection and the queries the courier code runs
''' on it.
''' </summary>
Public Class DBConnection
    Public Conn As PgSqlConnection

    Public Sub New(ByVal ConnectionString As String)
        Conn = New PgSqlConnection(ConnectionString)
        Conn.Open()
    End Sub

    Public Function ReturnDataTable(ByVal query As String) As DataTable
        Dim dt As DataTable = New DataTable
        Using reader As IDataReader = New PgSqlCommand(query, Conn).ExecuteReader()
            dt.Load(reader)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The first column of the first row, converted by CheckNull; with no row, the type's empty value.
    ''' </summary>
    Public Function ReturnData(ByVal query As String, ByVal ValueType As Type) As Object
        Dim dt As DataTable = ReturnDataTable(query)
        If dt.Rows.Count = 0 Then
            Return CheckNull(Nothing, ValueType)
        End If
        Return CheckNull(dt.Rows(0)(0), ValueType)
    End Function

    Public Sub ExecuteQuery(ByVal query As String, ByVal conn As PgSqlConnection, ByVal trans As PgSqlTransaction)
        Call New PgSqlCommand(query, conn, trans).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Nothing or DBNull gives "" (no type or String) or 0 in the given type; any other value is
    ''' returned as it is, or converted to the given type.
    ''' </summary>
    Public Function CheckNull(ByVal Value As Object, Optional ByVal ValueType As Type = Nothing) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then
            If ValueType Is Nothing OrElse ValueType Is GetType(String) Then
                Return ""
            End If
            Return Convert.ChangeType(0, ValueType)
        End If
        If ValueType Is Nothing Then
            Return Value
        End If
        Return Convert.ChangeType(Value, ValueType, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An INSERT of every column of the row but the identity column, its values written as
    ''' literals: DBNull as null, numbers in invariant culture, anything else quoted.
    ''' </summary>
    Public Function GenerateInsertQuery(ByVal dr As DataRow, ByVal TableName As String, ByVal IdentityColumn As String) As String
        Dim Columns As String = ""
        Dim Values As String = ""
        Dim Value As Object
        For Each col As DataColumn In dr.Table.Columns
            If Not String.Equals(col.ColumnName, IdentityColumn, StringComparison.OrdinalIgnoreCase) Then
                Value = dr(col)
                If Columns <> "" Then
                    Columns = Columns & ","
                    Values = Values & ","
                End If
                Columns = Columns & col.ColumnName
                Select Case Type.GetTypeCode(Value.GetType)
                    Case TypeCode.DBNull
                        Values = Values & "null"
                    Case TypeCode.SByte To TypeCode.Decimal
                        Values = Values & Convert.ToString(Value, CultureInfo.InvariantCulture)
                    Case Else
                        Values = Values & "'" & Replace(Convert.ToString(Value, CultureInfo.InvariantCulture), "'", "''") & "'"
                End Select
            End If
        Next
        Return "insert into " & TableName & " (" & Columns & ") values (" & Values & ")"
    End Function
End Class
