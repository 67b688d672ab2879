' Stand-in for System.Data.OleDb, which Mono does not implement: only what ReportView1 calls,
' handing the work on to the MariaDB on this machine through MySqlConnector. The ? markers are
' bound by position, as OLE DB binds them; the one rewrite is "select top N ..." into "... limit N".
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As New MySqlConnection()

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return Connection.ConnectionString
            End Get
            Set(value As String)
                Connection.ConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As MySqlCommand

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New MySqlCommand(Regex.Replace(selectCommandText, "^\s*select\s+top\s+(\d+)\s+(.*)$", "select $2 limit $1",
                                                           RegexOptions.IgnoreCase Or RegexOptions.Singleline), selectConnection.Connection)
        End Sub

        ''' <summary>As OLE DB's, a connection that was open stays open.</summary>
        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Using adapter As New MySqlDataAdapter(SelectCommand)
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function
    End Class

End Namespace
