' Stand-in for the framework's System.Data.OracleClient, which needs Oracle's client library and
' an Oracle server, neither of which can be had here. Each class hands on to MySqlConnector, which
' talks to MariaDB running with sql_mode=ORACLE (stubs/oracle-db.sh). Only the members that
' DataAccess calls are here.
Imports System.Data
Imports MySqlConnector

Namespace System.Data.OracleClient
    Public Class OracleConnection
        Friend ReadOnly Inner As MySqlConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New MySqlConnection(connectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            Return New OracleTransaction(Inner.BeginTransaction())
        End Function
    End Class

    Public Class OracleTransaction
        Friend ReadOnly Inner As MySqlTransaction

        Friend Sub New(ByVal inner As MySqlTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class OracleCommand
        Friend ReadOnly Inner As MySqlCommand

        Public Sub New(ByVal sql As String, ByVal conn As OracleConnection)
            Inner = New MySqlCommand(sql, conn.Inner)
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OracleConnection, ByVal tr As OracleTransaction)
            Inner = New MySqlCommand(sql, conn.Inner, tr.Inner)
        End Sub

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function
    End Class

    Public Class OracleDataAdapter
        Friend ReadOnly Inner As New MySqlDataAdapter()

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal conn As OracleConnection)
            SelectCommand = New OracleCommand(sql, conn)
        End Sub

        ''' <summary>
        ''' The real OracleDataAdapter.SelectCommand can also be read; here it can only be set.
        ''' </summary>
        Public WriteOnly Property SelectCommand As OracleCommand
            Set(ByVal value As OracleCommand)
                Inner.SelectCommand = value.Inner
            End Set
        End Property

        Public Function Fill(ByVal ds As DataSet, ByVal srcTable As String) As Integer
            Return Inner.Fill(ds, srcTable)
        End Function

        Public Function Update(ByVal rows As DataRow()) As Integer
            Return Inner.Update(rows)
        End Function

        Public Function Update(ByVal dt As DataTable) As Integer
            Return Inner.Update(dt)
        End Function

        Public Function Update(ByVal ds As DataSet, ByVal srcTable As String) As Integer
            Return Inner.Update(ds, srcTable)
        End Function
    End Class

    Public Class OracleCommandBuilder
        Private ReadOnly Inner As New MySqlCommandBuilder()

        ''' <summary>
        ''' The real OracleCommandBuilder.DataAdapter is readable too; in this stub it is
        ''' write-only.
        ''' </summary>
        Public WriteOnly Property DataAdapter As OracleDataAdapter
            Set(ByVal value As OracleDataAdapter)
                Inner.DataAdapter = value.Inner
            End Set
        End Property

        Public WriteOnly Property ConflictOption As ConflictOption
            Set(ByVal value As ConflictOption)
                Inner.ConflictOption = value
            End Set
        End Property

        Public WriteOnly Property SetAllValues As Boolean
            Set(ByVal value As Boolean)
                Inner.SetAllValues = value
            End Set
        End Property
    End Class
End Namespace
