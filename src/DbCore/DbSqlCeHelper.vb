Imports System.IO
Imports System.Reflection

Namespace DbCore
	''' <summary>
	''' Support database operations on SQL Server Compact Edition.
	''' </summary>
	Friend NotInheritable Class DbSqlCeHelper
		Private Sub New()
			' static class
		End Sub

		''' <summary>
		''' Create a new database file.
		''' </summary>
		''' <param name="providerName">Database provider name</param>
		''' <param name="connectionString">Connection string for opening a SQL Server Compact Edition database</param>
		''' <param name="message">If a external component is failed to execute, this parameter is filled by error message</param>
		''' <returns>True if succeed</returns>
		Public Shared Function CreateDatabase(providerName As String, connectionString As String, ByRef message As String) As Boolean
			Return ExecuteEngineCommand(providerName, connectionString, "CreateDatabase", message)
		End Function

		''' <summary>
		''' Execute a database maintenance command.
		''' </summary>
		''' <param name="providerName">Database provider name</param>
		''' <param name="connectionString">Connection string for opening a SQL Server Compact Edition database</param>
		''' <param name="message">If a external component is failed to execute, this parameter is filled by error message</param>
		''' <param name="command">The maintenance method</param>
		''' <returns>True if succeed</returns>
		Public Shared Function ExecuteEngineCommand(providerName As String, connectionString As String, command As String, ByRef message As String) As Boolean
			Dim engineType As Type
			Try
				Dim factory As System.Data.Common.DbProviderFactory
				factory = DynamicAssemblyLoader.GetFactory(providerName, message)
				' On failure, message keeps whatever GetFactory set.
				If factory Is Nothing Then
					Return False
				End If

				' The engine type is taken from the provider factory's own assembly, so the SQL
				' Server Compact library is only needed at run time. If the type is absent, the
				' later CreateInstance call fails and that error becomes the message.
				engineType = Assembly.Load(factory.GetType().Assembly.FullName).GetType("System.Data.SqlServerCe.SqlCeEngine")
			Catch ex As Exception
				message = ex.Message
				Return False
			End Try
			Dim engine As Object = Nothing
			Try
				engine = Activator.CreateInstance(engineType, connectionString)
				' The command string is used directly as the engine method name; Compact and
				' Repair receive extra arguments, any other method is called with none.
				Select Case command
					Case "Compact"
						Call CallByName(engine, command, Microsoft.VisualBasic.CallType.Method, String.Empty)
						Return True
					Case "Repair"
						Call CallByName(engine, command, Microsoft.VisualBasic.CallType.Method, String.Empty, 2)
						Return True
					Case Else
						Call CallByName(engine, command, Microsoft.VisualBasic.CallType.Method)
						Return True
				End Select
			Catch ex As SystemException
				message = ex.Message
				Return False
			Finally
				' Dispose runs only when construction succeeded.
				If engine IsNot Nothing Then
					Call CallByName(engine, "Dispose", Microsoft.VisualBasic.CallType.Method)
				End If
			End Try
		End Function

	End Class
End Namespace
