' Creates an empty database file by deleting any existing file at the path taken from the
' connection string, then opening and closing a connection made by the provider factory. A
' connection string that carries a password returns True with no file touched. Failures come back
' as False, with the exception text in message.
Imports System.Data.Common
Imports Galtario.Data.Common
Imports System.IO

Namespace DbCore

    Friend NotInheritable Class DbSQLiteHelper
        Private Sub New()
        End Sub

        Public Shared Function CreateDatabase(providerName As String, connectionString As String, ByRef message As String) As Boolean

            ' FailIfMissing=True would make the open fail for the file just deleted, so it is cut
            ' out. Only the form with a leading semicolon is matched.
            If connectionString.IndexOf(";FailIfMissing=True", StringComparison.OrdinalIgnoreCase) >= 0 Then
                connectionString = connectionString.Remove(connectionString.IndexOf(";FailIfMissing=True", StringComparison.OrdinalIgnoreCase), ";FailIfMissing=True".Length)
            End If

            ' The file path comes from the server part, or from the database part when that is
            ' empty.
            Dim dbFile As String = DbConnectionStrings.Server(connectionString)
            If String.IsNullOrEmpty(dbFile) Then
                dbFile = DbConnectionStrings.Database(connectionString)
            End If

            Dim password As String = DbConnectionStrings.Password(connectionString)

            If String.IsNullOrEmpty(password) Then
                Try
                    Dim dbProviderFactory As DbProviderFactory = DynamicAssemblyLoader.GetFactory(providerName, message)
                    If dbProviderFactory Is Nothing Then
                        Return False
                    End If

                    Dim dbConnection As DbConnection = dbProviderFactory.CreateConnection()
                    dbConnection.ConnectionString = connectionString

                    ' Deleting first makes the open start from a new file rather than keep old
                    ' contents.
                    If File.Exists(dbFile) Then File.Delete(dbFile)

                    dbConnection.Open()
                    dbConnection.Close()
                    Return True
                Catch ex As Exception
                    message = ex.Message
                    Return False
                End Try
            Else
                Return True
            End If
        End Function

    End Class

End Namespace
