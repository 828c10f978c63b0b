Namespace DbCore
    ''' <summary>
    ''' Helpers on DbProviderType. A class rather than a Module, so ServerType is not promoted
    ''' into the namespace, where it would clash with the many ServerType members and locals.
    ''' </summary>
    Friend NotInheritable Class DbProviderExtensions

        ''' <summary>
        ''' Private, so the class is never instantiated and only serves its shared function.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gives the server a provider type connects to, from the server named in the provider
        ''' type. NotInitialized stays NotInitialized; Unknown stays Unknown.
        ''' </summary>
        Friend Shared Function ServerType(providerType As DbProviderType) As DbServerType
            ' The provider types are grouped by the server named in them, whatever the driver
            ' technology (.NET, OLE DB or ODBC). For example, SqlServerOdbc13 lands in the first
            ' group and gives SqlServer. A provider type added to the enum but not listed here
            ' falls through to Unknown.
            Select Case providerType
                Case DbProviderType.SqlServerNet, DbProviderType.SqlServerNetCore, DbProviderType.SqlServerMsOleDbSql,
                     DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb11, DbProviderType.SqlServerOdbc,
                     DbProviderType.SqlServerOdbc11, DbProviderType.SqlServerOdbc13, DbProviderType.SqlServerOdbcDataDirect
                    Return DbServerType.SqlServer
                Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS,
                     DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS, DbProviderType.OracleOdbcDataDirect
                    Return DbServerType.Oracle
                Case DbProviderType.DB2Net, DbProviderType.DB2OleDb, DbProviderType.DB2OleDbMS,
                     DbProviderType.DB2Odbc, DbProviderType.Db2OdbcDataDirect
                    Return DbServerType.DB2
                Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc,
                     DbProviderType.MySqlOdbcDataDirect
                    Return DbServerType.MySQL
                Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                    Return DbServerType.NuoDB
                Case DbProviderType.PostgreSqlNet, DbProviderType.PostgreSqlOdbc, DbProviderType.PostgreSqlOdbcDataDirect
                    Return DbServerType.PostgreSQL
                Case DbProviderType.SnowflakeNet, DbProviderType.SnowflakeOdbc
                    Return DbServerType.Snowflake
                Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                    Return DbServerType.SqlServerCE
                Case DbProviderType.SQLiteNet, DbProviderType.SQLiteOleDb, DbProviderType.SQLiteOdbc
                    Return DbServerType.SQLite
                Case DbProviderType.VfpOleDb
                    Return DbServerType.FoxPro
                ' File formats map by format, not by driver: DbfJetOleDb, DbfAceOleDb and DbfOdbc
                ' all give DBF, and the Excel and CSV groups below follow the same rule.
                Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb, DbProviderType.DbfOdbc
                    Return DbServerType.DBF
                Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb, DbProviderType.ExcelOdbc
                    Return DbServerType.Excel
                Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb, DbProviderType.CsvOdbc
                    Return DbServerType.CSV
                Case DbProviderType.GaltarioText
                    ' As DbProviders pairs them when parsing a provider name.
                    Return DbServerType.Text
                ' The web provider type gives OData, the server whose object kinds keep their
                ' mixed-case names in DbObjectTypeKindExtensions.Name.
                Case DbProviderType.GaltarioWeb
                    Return DbServerType.OData
                ' Kept apart from Unknown, so a provider not yet set stays distinguishable from
                ' one with no known server.
                Case DbProviderType.NotInitialized
                    Return DbServerType.NotInitialized
                ' Unknown itself, and any unlisted or out-of-range value cast to DbProviderType,
                ' ends here.
                Case Else
                    Return DbServerType.Unknown
            End Select
        End Function

    End Class
End Namespace
