' Stands in for System.Data.SqlServerCe (SQL Server Compact): SqlCeCommand, its parameters, SqlCeDataReader,
' SqlCeResultSet and SqlCeDataAdapter, running the command on the connection's SQLite file through Mono.Data.Sqlite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Enum ResultSetOptions
        None = 0
        Updatable = 1
        Scrollable = 2
        Sensitive = 4
        Insensitive = 8
    End Enum

    Public Class SqlCeParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Friend ReadOnly Items As New List(Of SqlCeParameter)
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Return Add(New SqlCeParameter(parameterName, value))
        End Function
        Public Function Add(ByVal parameter As SqlCeParameter) As SqlCeParameter
            Items.Add(parameter)
            Return parameter
        End Function
        Public Sub Clear()
            Items.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As SqlCeParameter
            Get
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Public Property CommandText As String = ""
        Public Property Connection As SqlCeConnection
        ''' <summary>
        ''' CommandType is stored but Prepare never reads it, so TableDirect runs CommandText as SQL
        ''' here, whereas SQL Server Compact treats TableDirect's CommandText as a table name.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer
        Public ReadOnly Property Parameters As New SqlCeParameterCollection

        Public Sub New()
        End Sub
        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        ' The SQLite command: translated text, the parameters, on the open connection.
        Friend Function Prepare() As SqliteCommand
            If Connection Is Nothing OrElse Connection.Inner Is Nothing Then
                Throw New InvalidOperationException("The command requires an open and available connection. The connection's current state is closed.")
            End If
            Dim c As SqliteCommand = Connection.Inner.CreateCommand()
            c.CommandText = Translate(CommandText, Connection.CaseSensitive)
            For Each p As SqlCeParameter In Parameters.Items
                c.Parameters.AddWithValue(p.ParameterName, If(p.Value, DBNull.Value))
            Next
            Return c
        End Function

        Friend Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
            Try
                Return work()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Run(Function()
                           Using c As SqliteCommand = Prepare()
                               Return c.ExecuteNonQuery()
                           End Using
                       End Function)
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function()
                           Using c As SqliteCommand = Prepare()
                               Return c.ExecuteScalar()
                           End Using
                       End Function)
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlCeDataReader
            Return Run(Function() New SqlCeDataReader(Prepare().ExecuteReader(behavior)))
        End Function

        Public Function ExecuteResultSet(ByVal options As ResultSetOptions) As SqlCeResultSet
            ' The options argument is ignored: the result is a forward-only reader with no
            ' scrolling or row editing, whereas SQL Server Compact uses Scrollable and Updatable
            ' to allow moving about and changing rows through the result set.
            Return Run(Function() New SqlCeResultSet(Prepare().ExecuteReader()))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' A forward reader over the SQLite reader.
    Public Class SqlCeDataReader
        Inherits DbDataReader
        Friend ReadOnly R As DbDataReader
        Friend Sub New(ByVal reader As DbDataReader)
            R = reader
        End Sub
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return R.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return R.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return R.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return R.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return R.RecordsAffected
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return R(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return R(name)
            End Get
        End Property
        Public Overrides Function Read() As Boolean
            Return SqlCeCommand.Run(Function() R.Read())
        End Function
        Public Overrides Function NextResult() As Boolean
            Return R.NextResult()
        End Function
        ' SQL Server Compact gives a precision and scale for every column, and IsIdentity; SQLite leaves them out.
        Public Overrides Function GetSchemaTable() As DataTable
            Dim t As DataTable = R.GetSchemaTable()
            If Not t.Columns.Contains("IsIdentity") Then t.Columns.Add("IsIdentity", GetType(Boolean), "IsAutoIncrement")
            For Each row As DataRow In t.Rows
                If row.IsNull("NumericPrecision") Then row("NumericPrecision") = 0
                If row.IsNull("NumericScale") Then row("NumericScale") = 0
            Next
            Return t
        End Function
        Public Overrides Sub Close()
            R.Close()
        End Sub
        Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
            Return R.GetBoolean(i)
        End Function
        Public Overrides Function GetByte(ByVal i As Integer) As Byte
            Return R.GetByte(i)
        End Function
        Public Overrides Function GetBytes(ByVal i As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return R.GetBytes(i, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ByVal i As Integer) As Char
            Return R.GetChar(i)
        End Function
        Public Overrides Function GetChars(ByVal i As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return R.GetChars(i, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
            Return R.GetDataTypeName(i)
        End Function
        Public Overrides Function GetDateTime(ByVal i As Integer) As Date
            Return R.GetDateTime(i)
        End Function
        Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
            Return R.GetDecimal(i)
        End Function
        Public Overrides Function GetDouble(ByVal i As Integer) As Double
            Return R.GetDouble(i)
        End Function
        Public Overrides Function GetFieldType(ByVal i As Integer) As Type
            Return R.GetFieldType(i)
        End Function
        Public Overrides Function GetFloat(ByVal i As Integer) As Single
            Return R.GetFloat(i)
        End Function
        Public Overrides Function GetGuid(ByVal i As Integer) As Guid
            Return R.GetGuid(i)
        End Function
        Public Overrides Function GetInt16(ByVal i As Integer) As Short
            Return R.GetInt16(i)
        End Function
        Public Overrides Function GetInt32(ByVal i As Integer) As Integer
            Return R.GetInt32(i)
        End Function
        Public Overrides Function GetInt64(ByVal i As Integer) As Long
            Return R.GetInt64(i)
        End Function
        Public Overrides Function GetName(ByVal i As Integer) As String
            Return R.GetName(i)
        End Function
        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return R.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(ByVal i As Integer) As String
            Return R.GetString(i)
        End Function
        Public Overrides Function GetValue(ByVal i As Integer) As Object
            Return R.GetValue(i)
        End Function
        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return R.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
            Return R.IsDBNull(i)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
    End Class

    ' The result set of ExecuteResultSet; used here as a reader that knows HasRows.
    Public Class SqlCeResultSet
        Inherits SqlCeDataReader
        Friend Sub New(ByVal reader As DbDataReader)
            MyBase.New(reader)
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Implements IDisposable
        Public Property SelectCommand As SqlCeCommand

        Public Sub New()
        End Sub
        Public Sub New(ByVal selectCommand As SqlCeCommand)
            Me.SelectCommand = selectCommand
        End Sub
        Public Sub New(ByVal selectCommandText As String, ByVal connection As SqlCeConnection)
            SelectCommand = New SqlCeCommand(selectCommandText, connection)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Fill(Function(a) a.Fill(dataSet))
        End Function
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return Fill(Function(a) a.Fill(dataTable))
        End Function

        ' As ADO.NET adapters do: a closed connection is opened for the fill and closed again.
        Private Function Fill(ByVal work As Func(Of SqliteDataAdapter, Integer)) As Integer
            ' A SelectCommand of Nothing fails here with a NullReferenceException, whereas the
            ' ADO.NET adapters throw an InvalidOperationException when Fill is called without a
            ' SelectCommand.
            Dim cn As SqlCeConnection = SelectCommand.Connection
            Dim opened As Boolean = cn IsNot Nothing AndAlso cn.State = ConnectionState.Closed
            If opened Then cn.Open()
            Try
                Return SqlCeCommand.Run(Function()
                                            Using a As New SqliteDataAdapter(SelectCommand.Prepare())
                                                Return work(a)
                                            End Using
                                        End Function)
            Finally
                If opened Then cn.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
