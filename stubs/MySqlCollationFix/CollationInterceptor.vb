' Stand-in for MariaDB compatibility in MySql.Data 6.9: answers SHOW COLLATION without MariaDB 10.10+'s NULL-id rows, naming utf8mb3 as utf8.
' Named in the connection string as commandinterceptors=MySqlCollationFix.CollationInterceptor,MySqlCollationFix
Imports MySql.Data.MySqlClient

Namespace MySqlCollationFix
    Public Class CollationInterceptor
        Inherits BaseCommandInterceptor

        ''' <summary>MySql.Data 6.9 knows no 'utf8mb3' (MariaDB's name for utf8), so reading such columns would fail.</summary>
        Private Const Collations = "SELECT COLLATION_NAME AS Collation, REPLACE(CHARACTER_SET_NAME, 'utf8mb3', 'utf8') AS Charset, ID AS Id, " &
            "IS_DEFAULT AS `Default`, IS_COMPILED AS Compiled, SORTLEN AS Sortlen FROM information_schema.COLLATIONS WHERE ID IS NOT NULL"

        Public Overrides Function ExecuteReader(sql As String, behavior As CommandBehavior, ByRef returnValue As MySqlDataReader) As Boolean
            If Not sql.Trim().Equals("SHOW COLLATION", StringComparison.OrdinalIgnoreCase) Then Return False
            returnValue = New MySqlCommand(Collations, ActiveConnection).ExecuteReader(behavior)
            Return True
        End Function
    End Class
End Namespace
