' Stand-in for SQL Server's client for the program's own raw SQL on MariaDB: a thin ADO.NET provider around MySql.Data
' that takes SqlClient parameters (MySql.Data stores only its own), calls a procedure written in SQL Server's form
' ("Name @a, @b, 0, @count OUT", or CommandType.StoredProcedure) with CALL, filling the arguments the call leaves out
' (procedures on MariaDB have no defaults) and handing OUT values back, and lets SET IDENTITY_INSERT pass as the no-op it
' is on MariaDB. Entity Framework's own commands pass through unchanged to MySQL's EF provider.
' Registered as the ADO.NET provider MySqlCollationFix.SqlServerCalls (system.data/DbProviderFactories) named by the
' DefaultConnection, and as its Entity Framework provider (entityFramework/providers).
Imports System.Data.Common
Imports System.Data.Entity.Core.Common
Imports System.Data.Entity.Infrastructure.DependencyResolution
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Namespace MySqlCollationFix
    Public NotInheritable Class SqlServerCallsFactory
        Inherits DbProviderFactory
        Public Shared ReadOnly Instance As New SqlServerCallsFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlServerCallsConnection
        End Function
        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlServerCallsCommand(New MySqlCommand, True)
        End Function
        Public Overrides Function CreateParameter() As DbParameter
            Return New MySqlParameter
        End Function
        Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
            Return New MySqlConnectionStringBuilder
        End Function
    End Class

    Public NotInheritable Class SqlServerCallsServices
        Inherits DbProviderServices
        Public Shared ReadOnly Instance As New SqlServerCallsServices
        ''' <summary>
        ''' MySQL's EF provider, as the configuration registers it under MySql.Data's name.
        ''' </summary>
        Private Shared ReadOnly mysql As New Lazy(Of DbProviderServices)(Function() System.Data.Entity.DbConfiguration.DependencyResolver.GetService(Of DbProviderServices)("MySql.Data.MySqlClient"))
        Private ReadOnly Property inner As DbProviderServices
            Get
                Return mysql.Value
            End Get
        End Property

        Protected Overrides Function GetDbProviderManifestToken(connection As DbConnection) As String
            Return inner.GetProviderManifestToken(DirectCast(connection, SqlServerCallsConnection).Inner)
        End Function
        Protected Overrides Function GetDbProviderManifest(manifestToken As String) As DbProviderManifest
            Return inner.GetProviderManifest(manifestToken)
        End Function
        Protected Overrides Function CreateDbCommandDefinition(providerManifest As DbProviderManifest, commandTree As CommandTrees.DbCommandTree) As DbCommandDefinition
            Return New Definition(inner.CreateCommandDefinition(providerManifest, commandTree))
        End Function
        Protected Overrides Sub SetDbParameterValue(parameter As DbParameter, parameterType As System.Data.Entity.Core.Metadata.Edm.TypeUsage, value As Object)
            inner.SetParameterValue(parameter, parameterType, value)
        End Sub
        Public Overrides Function GetService(type As Type, key As Object) As Object
            Return inner.GetService(type, key)
        End Function
        Public Overrides Function GetServices(type As Type, key As Object) As IEnumerable(Of Object)
            Return inner.GetServices(type, key)
        End Function

        Private Class Definition
            Inherits DbCommandDefinition
            Private ReadOnly prototype As DbCommandDefinition
            Public Sub New(prototype As DbCommandDefinition)
                Me.prototype = prototype
            End Sub
            Public Overrides Function CreateCommand() As DbCommand
                Return New SqlServerCallsCommand(prototype.CreateCommand(), False)
            End Function
        End Class
    End Class

    Public NotInheritable Class SqlServerCallsConnection
        Inherits DbConnection
        Public ReadOnly Inner As New MySqlConnection

        Public Sub New()
            AddHandler Inner.StateChange, Sub(s, e) OnStateChange(e)
        End Sub
        Public Overrides Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Inner.ConnectionString = value
            End Set
        End Property
        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property
        Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
            Get
                Return SqlServerCallsFactory.Instance
            End Get
        End Property
        Public Overrides Sub ChangeDatabase(databaseName As String)
            Inner.ChangeDatabase(databaseName)
        End Sub
        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Public Overrides Sub Open()
            Inner.Open()
        End Sub
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return If(isolationLevel = IsolationLevel.Unspecified, Inner.BeginTransaction(), Inner.BeginTransaction(isolationLevel))
        End Function
        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlServerCallsCommand(Inner.CreateCommand(), True) With {.Connection = Me}
        End Function
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' A command of the program's own SQL (raw) holds any kind of parameter and is turned into MySql.Data's form when it
    ''' runs; a command of Entity Framework's keeps the parameters of MySQL's EF provider.
    ''' </summary>
    Public NotInheritable Class SqlServerCallsCommand
        Inherits DbCommand
        Private ReadOnly inner As DbCommand
        Private ReadOnly raw As ParameterList
        Private wrapper As SqlServerCallsConnection
        Private ReadOnly outs As New List(Of KeyValuePair(Of String, DbParameter))

        Public Sub New(inner As DbCommand, raw As Boolean)
            Me.inner = inner
            If raw Then Me.raw = New ParameterList
            CommandText = inner.CommandText
            CommandType = inner.CommandType
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer
            Get
                Return inner.CommandTimeout
            End Get
            Set(value As Integer)
                inner.CommandTimeout = value
            End Set
        End Property
        Public Overrides Property CommandType As CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                inner.UpdatedRowSource = value
            End Set
        End Property
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return wrapper
            End Get
            Set(value As DbConnection)
                wrapper = value
                inner.Connection = If(wrapper Is Nothing, Nothing, wrapper.Inner)
            End Set
        End Property
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return inner.Transaction
            End Get
            Set(value As DbTransaction)
                inner.Transaction = value
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return If(raw, inner.Parameters)
            End Get
        End Property
        Public Overrides Sub Cancel()
            inner.Cancel()
        End Sub
        ''' <summary>
        ''' Does nothing here, whereas SqlCommand.Prepare creates a prepared statement on the
        ''' server; the command goes as text on each run.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return inner.CreateParameter()
        End Function

        ''' <summary>
        ''' Unlike SqlCommand, which sets output parameters once its reader is closed, this path
        ''' does not call ReadOuts, so OUT parameters keep their values.
        ''' </summary>
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Translate()
            Return inner.ExecuteReader(behavior)
        End Function
        Public Overrides Function ExecuteNonQuery() As Integer
            ' For a raw SET IDENTITY_INSERT this returns 0 without running anything, where
            ' SqlCommand gives -1 for a SET statement.
            If Translate() AndAlso Regex.IsMatch(CommandText, "^\s*SET\s+IDENTITY_INSERT\s", RegexOptions.IgnoreCase) Then Return 0
            Dim result = inner.ExecuteNonQuery()
            ReadOuts()
            Return result
        End Function
        Public Overrides Function ExecuteScalar() As Object
            Translate()
            Dim result = inner.ExecuteScalar()
            ReadOuts()
            Return result
        End Function

        ''' <summary>
        ''' Sets the MySql.Data command from this one; True for the program's own SQL.
        ''' </summary>
        Private Function Translate() As Boolean
            inner.CommandText = CommandText
            inner.CommandType = CommandType
            If raw Is Nothing Then Return False
            inner.CommandType = CommandType.Text
            inner.Parameters.Clear()
            outs.Clear()
            For Each p As DbParameter In raw
                ' Only Input parameters are bound, so an InputOutput parameter's value is never
                ' sent, unlike SqlCommand, which passes it in and reads it back.
                If p.Direction = ParameterDirection.Input Then inner.Parameters.Add(If(TryCast(p, MySqlParameter), New MySqlParameter(Name(p), If(p.Value, DBNull.Value)) With {.DbType = p.DbType}))
            Next
            ' A StoredProcedure command without parameters yields the bare name, which fails the
            ' pattern below and is then sent as a plain text statement, as is a schema-qualified
            ' name since \w+ stops at the dot; SqlCommand runs the procedure in both cases.
            Dim text = If(CommandType = CommandType.StoredProcedure, CommandText & " " & String.Join(", ", raw.Cast(Of DbParameter).Select(Function(p) Name(p) & If(p.Direction = ParameterDirection.Input, "", " OUT"))), CommandText)
            Dim procedure = Regex.Match(text, "^\s*(\w+)\s+(@.*)$", RegexOptions.Singleline)
            If procedure.Success Then inner.CommandText = If(CallText(procedure.Groups(1).Value, procedure.Groups(2).Value.Split(","c)), CommandText)
            Return True
        End Function

        ''' <summary>
        ''' CALL with every argument the procedure declares: those given, NULL for a missing IN argument and a session
        ''' variable for each OUT one (read back by ReadOuts); Nothing when there is no such procedure.
        ''' </summary>
        Private Function CallText(procedure As String, given As String()) As String
            Dim modes As New List(Of String)
            Using q As New MySqlCommand("SELECT PARAMETER_MODE FROM information_schema.PARAMETERS WHERE SPECIFIC_SCHEMA = DATABASE() AND SPECIFIC_NAME = @name AND ORDINAL_POSITION > 0 ORDER BY ORDINAL_POSITION", inner.Connection, inner.Transaction)
                q.Parameters.AddWithValue("@name", procedure)
                Using r = q.ExecuteReader()
                    While r.Read()
                        modes.Add(r.GetString(0))
                    End While
                End Using
            End Using
            If modes.Count = 0 Then Return Nothing
            Dim args As New List(Of String)
            ' Arguments beyond those the procedure declares are dropped, where SQL Server rejects
            ' the call for too many arguments.
            For i = 0 To modes.Count - 1
                Dim arg = If(i < given.Length, given(i).Trim(), "NULL")
                Dim out = Regex.Match(arg, "^(\S+)\s+OUT(PUT)?$", RegexOptions.IgnoreCase)
                If out.Success OrElse modes(i) <> "IN" Then
                    arg = $"@`pts_out{i}`"
                    If out.Success Then outs.Add(New KeyValuePair(Of String, DbParameter)(arg, raw.Cast(Of DbParameter).FirstOrDefault(Function(p) Name(p).Equals(out.Groups(1).Value, StringComparison.OrdinalIgnoreCase))))
                End If
                args.Add(arg)
            Next
            Return $"CALL `{procedure}`({String.Join(", ", args)})"
        End Function

        Private Sub ReadOuts()
            For Each o In outs.Where(Function(x) x.Value IsNot Nothing)
                Using q As New MySqlCommand("SELECT " & o.Key, inner.Connection, inner.Transaction)
                    o.Value.Value = q.ExecuteScalar()
                End Using
            Next
        End Sub

        Private Shared Function Name(p As DbParameter) As String
            Return If(p.ParameterName.StartsWith("@"), p.ParameterName, "@" & p.ParameterName)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' The parameters of a raw command, of any ADO.NET provider.
    ''' </summary>
    Friend NotInheritable Class ParameterList
        Inherits DbParameterCollection
        Private ReadOnly items As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return items
            End Get
        End Property
        Public Overrides Function Add(value As Object) As Integer
            ' Takes a null or a parameter already in the list without complaint, where
            ' SqlParameterCollection throws ArgumentNullException or ArgumentException.
            items.Add(value)
            Return items.Count - 1
        End Function
        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub
        Public Overrides Sub Clear()
            items.Clear()
        End Sub
        Public Overrides Function Contains(value As Object) As Boolean
            Return items.Contains(value)
        End Function
        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(items, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return items.GetEnumerator()
        End Function
        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return items(index)
        End Function
        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            ' A name not in the list gives index -1, so List throws ArgumentOutOfRangeException,
            ' where SqlParameterCollection throws IndexOutOfRangeException; the same holds for
            ' RemoveAt and SetParameter by name.
            Return items(IndexOf(parameterName))
        End Function
        Public Overrides Function IndexOf(value As Object) As Integer
            Return items.IndexOf(value)
        End Function
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return items.FindIndex(Function(p) p.ParameterName.TrimStart("@"c).Equals(parameterName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Sub Insert(index As Integer, value As Object)
            items.Insert(index, value)
        End Sub
        Public Overrides Sub Remove(value As Object)
            items.Remove(value)
        End Sub
        Public Overrides Sub RemoveAt(index As Integer)
            items.RemoveAt(index)
        End Sub
        Public Overrides Sub RemoveAt(parameterName As String)
            items.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            items(index) = value
        End Sub
        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            items(IndexOf(parameterName)) = value
        End Sub
    End Class
End Namespace
