' Stand-in for SQL Server's typing of UNION results: MariaDB types a column of a UNION as text when its
' first branch holds NULL, so Entity Framework's Include queries get "1"/"0" where they read a Boolean.
' Also stands in for the canonical function CurrentUtcDateTime (Date.UtcNow in a query), which MySQL's provider
' leaves as a call to a function of that name in the database.
' Registered in the entityFramework/interceptors section of the configuration.
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure.Interception

Namespace MySqlCollationFix
    Public Class UnionReaderInterceptor
        Implements IDbCommandInterceptor

        Public Sub ReaderExecuted(command As DbCommand, context As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuted
            If context.Result IsNot Nothing AndAlso command.CommandText.Contains("UNION ALL") Then context.Result = New TextBooleanReader(context.Result)
        End Sub

        Public Sub ReaderExecuting(command As DbCommand, context As DbCommandInterceptionContext(Of DbDataReader)) Implements IDbCommandInterceptor.ReaderExecuting
            If command.CommandText.Contains("CurrentUtcDateTime") Then command.CommandText = Text.RegularExpressions.Regex.Replace(command.CommandText, "(`?\w+`?\.)?`?CurrentUtcDateTime`?\(\)", "UTC_TIMESTAMP()")
        End Sub
        Public Sub NonQueryExecuting(command As DbCommand, context As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuting
        End Sub
        Public Sub NonQueryExecuted(command As DbCommand, context As DbCommandInterceptionContext(Of Integer)) Implements IDbCommandInterceptor.NonQueryExecuted
        End Sub
        Public Sub ScalarExecuting(command As DbCommand, context As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuting
        End Sub
        Public Sub ScalarExecuted(command As DbCommand, context As DbCommandInterceptionContext(Of Object)) Implements IDbCommandInterceptor.ScalarExecuted
        End Sub
    End Class

    ''' <summary>
    ''' Passes every call to the reader it wraps; a text that the provider cannot turn into the Boolean or
    ''' TimeSpan the model expects ("1", "08:00:00") is read as that value.
    ''' </summary>
    Friend Class TextBooleanReader
        Inherits DbDataReader
        Private ReadOnly r As DbDataReader

        Public Sub New(reader As DbDataReader)
            r = reader
        End Sub

        Public Overrides Function GetBoolean(i As Integer) As Boolean
            Try
                Return r.GetBoolean(i)
            Catch ex As FormatException
                Return r.GetString(i) <> "0"
            End Try
        End Function

        Default Public Overrides ReadOnly Property Item(i As Integer) As Object
            Get
                Return r(i)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return r(name)
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return r.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return r.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return r.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property
        Public Overrides Sub Close()
            r.Close()
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then r.Dispose()
            MyBase.Dispose(disposing)
        End Sub
        Public Overrides Function GetByte(i As Integer) As Byte
            Return Convert.ToByte(r.GetValue(i))
        End Function
        Public Overrides Function GetBytes(i As Integer, fieldOffset As Long, buffer() As Byte, bufferoffset As Integer, length As Integer) As Long
            Return r.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function
        Public Overrides Function GetChar(i As Integer) As Char
            Return r.GetChar(i)
        End Function
        Public Overrides Function GetChars(i As Integer, fieldoffset As Long, buffer() As Char, bufferoffset As Integer, length As Integer) As Long
            Return r.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function
        Public Overrides Function GetDataTypeName(i As Integer) As String
            Return r.GetDataTypeName(i)
        End Function
        Public Overrides Function GetDateTime(i As Integer) As Date
            Return Convert.ToDateTime(r.GetValue(i))
        End Function
        Public Overrides Function GetDecimal(i As Integer) As Decimal
            Return Convert.ToDecimal(r.GetValue(i), Globalization.CultureInfo.InvariantCulture)
        End Function
        Public Overrides Function GetDouble(i As Integer) As Double
            Return Convert.ToDouble(r.GetValue(i), Globalization.CultureInfo.InvariantCulture)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return r.GetEnumerator()
        End Function
        Public Overrides Function GetFieldType(i As Integer) As Type
            Return r.GetFieldType(i)
        End Function
        Public Overrides Function GetFloat(i As Integer) As Single
            Return Convert.ToSingle(r.GetValue(i), Globalization.CultureInfo.InvariantCulture)
        End Function
        Public Overrides Function GetGuid(i As Integer) As Guid
            Dim v = r.GetValue(i)
            Return If(TypeOf v Is Guid, DirectCast(v, Guid), New Guid(v.ToString()))
        End Function
        Public Overrides Function GetInt16(i As Integer) As Short
            Return Convert.ToInt16(r.GetValue(i))
        End Function
        Public Overrides Function GetInt32(i As Integer) As Integer
            Return Convert.ToInt32(r.GetValue(i))
        End Function
        Public Overrides Function GetInt64(i As Integer) As Long
            Return Convert.ToInt64(r.GetValue(i))
        End Function
        Public Overrides Function GetName(i As Integer) As String
            Return r.GetName(i)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return r.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(i As Integer) As String
            Return r.GetValue(i).ToString()
        End Function
        Public Overrides Function GetValue(i As Integer) As Object
            Try
                Return r.GetValue(i)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                Dim text = r.GetString(i), time As TimeSpan
                If TimeSpan.TryParse(text, time) AndAlso text.Contains(":") Then Return time
                Return text <> "0"
            End Try
        End Function
        Public Overrides Function GetValues(values() As Object) As Integer
            Return r.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(i As Integer) As Boolean
            Return r.IsDBNull(i)
        End Function
        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function
        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function
    End Class
End Namespace
