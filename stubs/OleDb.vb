' Stand-in for OLE DB (System.Data.OleDb), which Mono does not implement ("OleDb is not implemented").
' Like Windows' OLE DB provider for ODBC (MSDASQL), it hands every call on to ODBC (System.Data.Odbc);
' other providers (Jet for a file database) can't be had here and are refused on Open.
' Only the members that the service calls.
Imports System.Data.Common
Imports System.Data.Odbc

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Odbc As New OdbcConnection
        Private ReadOnly Provider As String

        Public Sub New(ByVal connectionString As String)
            ' Provider=MSDASQL picks ODBC; the rest is the ODBC connection string, OLE DB's Password is ODBC's PWD
            Dim b As New DbConnectionStringBuilder(True)
            b.ConnectionString = connectionString
            Provider = If(b.ContainsKey("Provider"), b("Provider"), "")
            b.Remove("Provider")
            If b.ContainsKey("Password") Then
                b("PWD") = b("Password")
                b.Remove("Password")
            End If
            Odbc.ConnectionString = b.ConnectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Odbc.State
            End Get
        End Property

        Public Sub Open()
            If Not Provider.ToUpper.StartsWith("MSDASQL") Then
                Throw New NotSupportedException("OLE DB provider " & Provider & " is not available here, only MSDASQL (ODBC).")
            End If
            Odbc.Open()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Odbc As New OdbcCommand

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
            Get
                Return Odbc.CommandText
            End Get
            Set(ByVal value As String)
                Odbc.CommandText = value
            End Set
        End Property

        Public WriteOnly Property Connection As OleDbConnection
            Set(ByVal value As OleDbConnection)
                Odbc.Connection = value.Odbc
            End Set
        End Property

        Public ReadOnly Property Parameters As OdbcParameterCollection
            Get
                Return Odbc.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Odbc.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Odbc.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Odbc.ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Odbc As OdbcDataReader

        Friend Sub New(ByVal reader As OdbcDataReader)
            Odbc = reader
        End Sub

        Public Function Read() As Boolean
            Return Odbc.Read()
        End Function

        Public Sub Close()
            Odbc.Close()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Odbc(name)
            End Get
        End Property
    End Class

End Namespace
