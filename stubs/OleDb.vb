' Stand-in for System.Data.OleDb, which Mono leaves unimplemented: a namespace OleDb at the global
' level binds before System.Data.OleDb for src/'s OleDb.OleDbConnection. The members src/ calls,
' handing on to System.Data.Odbc with the same connection string.
Imports System.Data.Odbc

Namespace OleDb

    Public Class OleDbConnection
        Friend ReadOnly Native As New OdbcConnection

        Public Property ConnectionString() As String
            Get
                Return Native.ConnectionString
            End Get
            Set(ByVal Value As String)
                Native.ConnectionString = Value
            End Set
        End Property

        Public Sub Open()
            Native.Open()
        End Sub

        Public Sub Close()
            Native.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Native As New OdbcCommand
        Private mConnection As OleDbConnection

        Public Property CommandText() As String
            Get
                Return Native.CommandText
            End Get
            Set(ByVal Value As String)
                Native.CommandText = Value
            End Set
        End Property

        Public Property Connection() As OleDbConnection
            Get
                Return mConnection
            End Get
            Set(ByVal Value As OleDbConnection)
                mConnection = Value
                Native.Connection = Value.Native
            End Set
        End Property
    End Class

    Public Class OleDbDataAdapter
        Public SelectCommand As OleDbCommand

        Public Function Fill(ByVal DataSet As DataSet, ByVal SrcTable As String) As Integer
            Return New OdbcDataAdapter(SelectCommand.Native).Fill(DataSet, SrcTable)
        End Function
    End Class

End Namespace
