' Runs SQL text and DataSet changes against Oracle through System.Data.OracleClient, using a
' connection string read once from ora.txt. Each method opens its own connection and closes it in
' Finally. Most methods catch every exception, append its message to error.txt and return a
' fallback ("" / Nothing / False), so callers detect failure only by the return value. Saves of
' DataRows, DataTables and DataSets build their INSERT/UPDATE/DELETE statements with a command
' builder from "SELECT * FROM" plus the table name. UpdateDataset alone wraps its saves in a
' transaction and rethrows.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Data.OracleClient


Public Class DataAccess

    ''' <summary>
    ''' Read when the class is first used, from ora.txt in the process's current directory; if the
    ''' file cannot be read, type initialization fails and no method of this class can run.
    ''' </summary>
    Public Shared mainConn As String = System.IO.File.ReadAllText("ora.txt", System.Text.Encoding.UTF8)

  
#Region "Oracle"
    ''' <summary>
    ''' Returns the first column of the first row as text. A query with no rows gives Nothing, whose
    ''' ToString throws, so that case is logged and "" is returned, the same as a database error.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sql As String) As String
        Dim conn As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim cmd As OracleClient.OracleCommand = New OracleClient.OracleCommand(sql, conn)
        Dim retVal As Object = Nothing
        Try
            conn.Open()
            retVal = cmd.ExecuteScalar()
            Return retVal.ToString()

        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return ""
        Finally
            conn.Close()
        End Try

    End Function

    Public Shared Function GetSingleVal(ByVal sql As String) As String
        Try

            ' Any failure ends in "": ExecuteQuery returning Nothing, an empty table (Rows(0)
            ' throws) or a database error. A DBNull cell also gives "", since its ToString is
            ' empty.
            Return ExecuteQuery(sql, "tb").Tables(0).Rows(0)(0).ToString()

        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any error, so callers must check before reading Tables.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal sql As String, ByVal tableName As String) As DataSet
        Dim connection As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim dataadapter As OracleClient.OracleDataAdapter = New OracleClient.OracleDataAdapter(sql, connection)
        Dim dataset As DataSet = New DataSet()
        Try
            connection.Open()
            dataadapter.Fill(dataset, tableName)
            Return dataset

        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return Nothing
        Finally
            connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the statement runs, whatever the number of affected rows.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sql As String) As Boolean
        Dim connection As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim command As OracleClient.OracleCommand = New OracleClient.OracleCommand(sql, connection)
        Try
            connection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return False
        Finally
            connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Each row is saved through its own adapter and with no transaction, so if a later row fails,
    ''' rows saved before it stay saved. The command builder can only generate UPDATE and DELETE
    ''' when the table has a primary key.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal drs() As DataRow) As Boolean
        Dim connection As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim str_sqlString As String = String.Empty
        Try
            connection.Open()

            For Each row As DataRow In drs
                Dim cmdbldr As New OracleClient.OracleCommandBuilder
                str_sqlString = "SELECT * FROM " + row.Table.TableName 'Select all from any table
                Dim da As New OracleClient.OracleDataAdapter(str_sqlString, connection)
                cmdbldr.DataAdapter = da
                ' Update sends the statement that matches the row's RowState and, on success,
                ' accepts the row's changes.
                da.Update(New DataRow() {row})
            Next
            Return True
        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return False
        Finally
            connection.Close()
        End Try
    End Function

    Public Shared Function ExecuteNonQuery(ByVal dt As DataTable) As Boolean
        Dim connection As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim str_sqlString As String = String.Empty
        Try
            connection.Open()

            Dim cmdbldr As New OracleClient.OracleCommandBuilder

            str_sqlString = "SELECT * FROM " + dt.TableName 'Select all from any table
            Dim da As New OracleClient.OracleDataAdapter(str_sqlString, connection)
            cmdbldr.DataAdapter = da
            da.Update(dt)

            Return True
        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return False
        Finally
            connection.Close()
        End Try
    End Function

    Public Shared Function ExecuteNonQuery(ByVal ds As DataSet) As Boolean
        Dim connection As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        Dim str_sqlString As String = String.Empty
        Try
            connection.Open()

            ' Tables are saved in collection order, each through its own adapter and without a
            ' transaction, so a failure in one table leaves earlier tables saved.
            For Each dt As DataTable In ds.Tables
                'table level update

                Dim cmdbldr As New OracleClient.OracleCommandBuilder

                str_sqlString = "SELECT * FROM " + dt.TableName 'Select all from any table
                Dim da As New OracleClient.OracleDataAdapter(str_sqlString, connection)
                cmdbldr.DataAdapter = da
                da.Update(ds, dt.TableName)

            Next
            Return True
        Catch e As Exception
            File.AppendAllText("error.txt", e.Message + vbNewLine)
            Return False
        Finally
            connection.Close()
        End Try
    End Function

    'pk fix
    Public Shared Function GetPKID() As String

        ' Reads the next value of the PK_ID sequence; any failure comes back as "" through
        ' ExecuteScalar.
        Dim sqlString As String = "SELECT PK_ID.NEXTVAL FROM DUAL"

        Return ExecuteScalar(sqlString)

    End Function

    Public Shared Function GetAppServerDateTime() As String
        ' Uses the clock of the process running this code, formatted with the current culture.
        Return DateTime.Now.ToString()
    End Function

    Public Shared Function UpdateDataset(ByVal ds As DataSet) As Boolean
        Dim conn As OracleClient.OracleConnection = New OracleClient.OracleConnection(mainConn)
        ' The connection is opened outside the Try, so a connection failure propagates without
        ' being logged. All tables are saved in one transaction: a failure saves none of them.
        conn.Open()
        Dim tr As OracleClient.OracleTransaction = conn.BeginTransaction()

        Try
            For Each dtbl As DataTable In ds.Tables

                If dtbl IsNot Nothing Then
                    Dim i As Integer = 0
                    For i = 0 To dtbl.Rows.Count - 1

                        ' Only Added and Modified rows are normalized; the values of Deleted and
                        ' Unchanged rows are not touched.
                        If dtbl.Rows(i).RowState = DataRowState.Modified Or dtbl.Rows(i).RowState = DataRowState.Added Then
                            Dim c As Integer = 0
                            For c = 0 To dtbl.Columns.Count - 1

                                ' Byte-array columns are skipped, so binary values are never
                                ' converted to text or cleared.
                                If dtbl.Columns(c).DataType Is System.Type.GetType("System.Byte[]") Then
                                    'Do nothing - we skip binary fields
                                Else
                                    Try
                                        ' Blank text becomes DBNull. For example, "   " trims to
                                        ' "" and is stored as null. CStr throws on DBNull and on
                                        ' values it cannot convert, and the Catch below sets those
                                        ' values to DBNull as well.
                                        If CStr(dtbl.Rows(i)(dtbl.Columns(c).ColumnName)).Trim = "" Then
                                            'Cambiar a texto vacio o nulo
                                            dtbl.Rows(i).BeginEdit()
                                            dtbl.Rows(i)(dtbl.Columns(c).ColumnName) = DBNull.Value
                                            dtbl.Rows(i).EndEdit()
                                            '[cambie esto para Columns(c) ex Columns(i)]
                                        End If
                                    Catch exception As System.Exception

                                        'Cambiar a texto vacio o nulo
                                        dtbl.Rows(i).BeginEdit()
                                        dtbl.Rows(i)(dtbl.Columns(c).ColumnName) = DBNull.Value
                                        '[cambie esto para Columns(c) ex Columns(i)]
                                        dtbl.Rows(i).EndEdit()
                                    End Try
                                End If
                            Next

                        End If
                    Next

                    Dim da As OracleClient.OracleDataAdapter = New OracleClient.OracleDataAdapter()
                    Dim cb As OracleClient.OracleCommandBuilder = New OracleClient.OracleCommandBuilder()

                    ' The select command carries the transaction's connection and tr, so the
                    ' builder's commands run inside the same transaction.
                    da.SelectCommand = New OracleClient.OracleCommand("SELECT * FROM " & dtbl.TableName, conn, tr)

                    ' OverwriteChanges matches rows by key only, so an update overwrites whatever
                    ' is stored, with no check for concurrent edits.
                    cb.ConflictOption = ConflictOption.OverwriteChanges
                    cb.SetAllValues = False    'Change to true if all, not just changed, fields should be updated
                    cb.DataAdapter = da
                    da.Update(ds, dtbl.TableName)
                End If
            Next

            ' Commits only after every table has been saved; any exception before this point rolls
            ' back all tables.
            tr.Commit()
            Return True 'It did work
        Catch e As Exception
            tr.Rollback()
            System.IO.File.AppendAllText("error.txt", e.Message + vbNewLine)
            ' Unlike the other methods, the exception is logged and then rethrown to the caller
            ' instead of being turned into a return value.
            Throw e
        Finally
            conn.Close()
        End Try
    End Function

#End Region


End Class
