' Stand-in for the Jet OLE DB provider and the Access database: the few System.Data.OleDb members
' that Dakapo calls, handing the Jet SQL on to a SQLite file through Mono.Data.Sqlite.
' The connection string keeps its OleDb form (Provider=...;Data Source=<file>).
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal strConnString As String)
            Dim objBuilder As New DbConnectionStringBuilder()
            objBuilder.ConnectionString = strConnString
            ' The Provider keyword is removed and never checked, so any provider name is accepted
            ' here, whereas OleDb needs a valid, installed provider.
            objBuilder.Remove("Provider")
            Inner = New SqliteConnection(objBuilder.ConnectionString)
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction())
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal objInner As SqliteTransaction)
            Inner = objInner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class OleDbParameter
        Friend ReadOnly Value As Object

        ' The name is not needed: "?" is bound by position
        Public Sub New(ByVal strName As String, ByVal objValue As Object)
            Value = objValue
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New List(Of OleDbParameter)

        Public Sub New()
        End Sub

        Public Sub New(ByVal strSQL As String, ByVal objConn As OleDbConnection)
            CommandText = strSQL
            Connection = objConn
        End Sub

        ' Jet binds "?" by position, as SQLite does
        Private Function Build() As SqliteCommand
            Dim objCmd As New SqliteCommand(CommandText, Connection.Inner)
            ' OleDb throws when a command runs on a connection with a pending transaction and its
            ' Transaction is not set; this stub makes no such check.
            If Transaction IsNot Nothing Then objCmd.Transaction = Transaction.Inner
            For Each objParam As OleDbParameter In Parameters
                objCmd.Parameters.Add(New SqliteParameter() With {.Value = objParam.Value})
            Next
            Return objCmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Build().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Build().ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly mInner As SqliteDataReader

        Friend Sub New(ByVal objInner As SqliteDataReader)
            mInner = objInner
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return mInner.HasRows
            End Get
        End Property

        ' Like Jet, SQLite's reader finds a column whatever the case of its name
        Default Public ReadOnly Property Item(ByVal strName As String) As Object
            Get
                Return mInner(strName)
            End Get
        End Property

        Public Function Read() As Boolean
            Return mInner.Read()
        End Function

        Public Function GetString(ByVal intIndex As Integer) As String
            Return mInner.GetString(intIndex)
        End Function

        Public Sub Close()
            mInner.Close()
        End Sub
    End Class

End Namespace
