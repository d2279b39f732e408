' Stand-in for the Jet OLE DB provider, which Mono lacks ("OleDb is not implemented"). It declares
' only the OleDb members that SollaVo calls and runs them on the connection string's Data Source
' file, opened as an SQLite database through Mono.Data.Sqlite. "?" placeholders bind by position,
' as in OLE DB; the database password is not used.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend Shared ReadOnly Factory As DbProviderFactory = DbProviderFactories.GetFactory("Mono.Data.Sqlite")
        Friend ReadOnly Inner As DbConnection = Factory.CreateConnection()

        ''' <summary>
        ''' Only Data Source is taken from the connection string, and no Provider is needed here;
        ''' the OleDbConnection of System.Data.OleDb throws when the string names no Provider.
        ''' </summary>
        Public Sub New(ByVal strConnection As String)
            Dim csbJet As New DbConnectionStringBuilder()
            Dim csbSqlite As DbConnectionStringBuilder = Factory.CreateConnectionStringBuilder()

            csbJet.ConnectionString = strConnection
            csbSqlite("Data Source") = CStr(csbJet("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
            ' Jet cannot open a missing file, so neither may this.
            csbSqlite("FailIfMissing") = True
            Inner.ConnectionString = csbSqlite.ConnectionString
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend ReadOnly Inner As DbCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal strSQL As String, ByVal dcnConnection As OleDbConnection)
            Me.New(dcnConnection.Inner.CreateCommand())
            Inner.CommandText = strSQL
        End Sub

        Friend Sub New(ByVal cmdInner As DbCommand)
            Inner = cmdInner
            Parameters = New OleDbParameterCollection(cmdInner)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly cmdInner As DbCommand

        Friend Sub New(ByVal cmdOwner As DbCommand)
            cmdInner = cmdOwner
        End Sub

        ''' <summary>
        ''' The name is dropped: the parameter binds to the next unnamed "?" by its position.
        ''' </summary>
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As DbParameter
            Dim parameter As DbParameter = cmdInner.CreateParameter()
            parameter.Value = If(value, DBNull.Value)
            cmdInner.Parameters.Add(parameter)
            Return parameter
        End Function
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Friend ReadOnly Inner As DbDataAdapter = OleDbConnection.Factory.CreateDataAdapter()

        Public Sub New(ByVal cmdSelect As OleDbCommand)
            Inner.SelectCommand = cmdSelect.Inner
        End Sub

        Public Sub New(ByVal strSQL As String, ByVal dcnConnection As OleDbConnection)
            Me.New(New OleDbCommand(strSQL, dcnConnection))
        End Sub

        ''' <summary>
        ''' Write-only in this stub, whereas the InsertCommand and UpdateCommand of the
        ''' OleDbDataAdapter in System.Data.OleDb can also be read.
        ''' </summary>
        Public WriteOnly Property InsertCommand() As OleDbCommand
            Set(ByVal value As OleDbCommand)
                Inner.InsertCommand = value.Inner
            End Set
        End Property

        Public WriteOnly Property UpdateCommand() As OleDbCommand
            Set(ByVal value As OleDbCommand)
                Inner.UpdateCommand = value.Inner
            End Set
        End Property

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return Inner.Fill(dataTable)
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Inner.Fill(dataSet, srcTable)
        End Function

        Public Function Update(ByVal dataTable As DataTable) As Integer
            Return Inner.Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommandBuilder
        Implements IDisposable

        Private ReadOnly Inner As DbCommandBuilder = OleDbConnection.Factory.CreateCommandBuilder()

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Inner.DataAdapter = adapter.Inner
        End Sub

        Public Function GetInsertCommand() As OleDbCommand
            Return New OleDbCommand(Inner.GetInsertCommand())
        End Function

        Public Function GetUpdateCommand() As OleDbCommand
            Return New OleDbCommand(Inner.GetUpdateCommand())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

End Namespace
