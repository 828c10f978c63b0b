Imports System.Globalization


Namespace DbCore


	''' <summary>
	''' The functions to read values from <see cref="Common.DbDataReader"/>.
	''' </summary>
	Friend Class DbDataReaderAdaptiveFunctions


		''' <summary>
		''' The value of this constant equals its own name, "MySqlDateTime". It is the key used to
		''' match a runtime type's Name, so renaming the constant changes the lookup.
		''' </summary>
		Friend Const MySqlDateTime As String = NameOf(MySqlDateTime)

		''' <summary>
		''' The value equals its own name, "NpgsqlTypes". It is compared with Type.Namespace in
		''' GetValueFunction.
		''' </summary>
		Friend Const NpgsqlTypes As String = NameOf(NpgsqlTypes)
		''' <summary>
		''' Mapping of the data types and their corresponding reader functions
		''' </summary>
		Private ReadOnly _ValueFunctions As New Dictionary(Of Type, DbReaderValueFunction)

		''' <summary>
		''' This dictionary is needed to map the types that are known by name rather than by type.
		''' Mainly it is MySqlDateTime type from MySql.Data library.
		''' Of course, if custom types are need to be specially treated they can be added here
		''' </summary>
		Private ReadOnly _SpecificValueFunctions As New Dictionary(Of String, DbReaderValueFunction)(StringComparer.OrdinalIgnoreCase)

		''' <summary>
		''' The dictionaries are filled before any lookup. Subclasses can change entries afterwards
		''' through the protected properties.
		''' </summary>
		Friend Sub New()
			InitializeFunctionDictionaries()

		End Sub

		''' <summary>
		''' Mapping of the data types and their corresponding reader functions
		''' </summary>
		Protected ReadOnly Property ValueFunctions As Dictionary(Of Type, DbReaderValueFunction)
			Get
				Return _ValueFunctions
			End Get
		End Property

		''' <summary>
		''' This dictionary is needed to map the types that are known by name rather than by type.
		''' Mainly it is MySqlDateTime type from MySql.Data library.
		''' Of course, if custom types are need to be specially treated they can be added here
		''' </summary>
		Protected ReadOnly Property SpecificValueFunctions As Dictionary(Of String, DbReaderValueFunction)
			Get
				Return _SpecificValueFunctions
			End Get
		End Property
		''' <summary>
		''' Initialization of the dictionaries with the binding of the data types with Value functions for reading DataReader
		''' </summary>
		Private Sub InitializeFunctionDictionaries()

			ValueFunctions(GetType(String)) = AddressOf GetString
			ValueFunctions(GetType(Date)) = AddressOf GetDateTime

			ValueFunctions(GetType(Short)) = AddressOf GetInt16
			ValueFunctions(GetType(Integer)) = AddressOf GetInt32
			ValueFunctions(GetType(Long)) = AddressOf GetInt64

			ValueFunctions(GetType(UShort)) = AddressOf GetUInt16
			ValueFunctions(GetType(UInteger)) = AddressOf GetUInt32
			ValueFunctions(GetType(ULong)) = AddressOf GetUInt64

			ValueFunctions(GetType(Double)) = AddressOf GetDouble
			ValueFunctions(GetType(Single)) = AddressOf GetFloat
			ValueFunctions(GetType(Decimal)) = AddressOf GetDecimal

			ValueFunctions(GetType(Boolean)) = AddressOf GetBoolean
			ValueFunctions(GetType(Char)) = AddressOf GetChar
			ValueFunctions(GetType(Guid)) = AddressOf GetGuid

			ValueFunctions(GetType(SByte)) = AddressOf GetSByte
			ValueFunctions(GetType(Byte)) = AddressOf GetByte

			ValueFunctions(GetType(Byte())) = AddressOf GetBytes

			ValueFunctions(GetType(DateTimeOffset)) = AddressOf GetDateTimeOffset
			ValueFunctions(GetType(TimeSpan)) = AddressOf GetTimeSpan

			ValueFunctions(GetType(BitArray)) = AddressOf GetBitArray

			ValueFunctions(GetType(Dictionary(Of String, Object))) = AddressOf GetDictionary
			ValueFunctions(GetType(IDictionary(Of String, Object))) = AddressOf GetDictionary
			ValueFunctions(GetType(List(Of Object))) = AddressOf GetList
			ValueFunctions(GetType(IList(Of Object))) = AddressOf GetList

			' This is keyed by type name rather than by Type, so the MySQL type can be recognised
			' without a reference to its assembly.
			SpecificValueFunctions(MySqlDateTime) = AddressOf GetMySqlDateTime

		End Sub

		''' <summary>
		''' Get <see cref="DbReaderValueFunction"/> for the data type.
		''' It is the function that will be called  by <see cref="Common.DbDataReader"/> when it reads the column cell.
		''' </summary>
		''' <param name="dataType">.NET type of the column</param>
		''' <param name="dataTypeName">Name of the column type in Database. It is used to distinguish between DateTime & Time and some others types</param>
		''' <param name="providerType">For specific (non-.NET) database providers DB provider type is considered separately</param>
		''' <returns>Function reading data from DbReader</returns>
		Friend Overridable Function GetValueFunction(dataType As Type, dataTypeName As String, providerType As DbProviderType) As DbReaderValueFunction

			' With no .NET type known, the choice is deferred to GetTypedValue, which looks the
			' value up by its runtime type on every call.
			If dataType Is Nothing Then
				Return AddressOf GetTypedValue
			End If

			Dim valueFunction As DbReaderValueFunction = Nothing

			' The lookup is by exact Type, so a subclass or another implementation of a registered
			' type finds no entry here. That is why both the concrete and interface forms of the
			' dictionary and list are registered.
			If ValueFunctions.TryGetValue(dataType, valueFunction) Then

				Select Case dataType.Name

					Case NameOf([DateTime])

						' The check is ordinal and case-sensitive, so only the exact names "DATE"
						' and "date" switch to GetDate. Any other spelling keeps GetDateTime,
						' which performs the same conversion through GetValue(Date).
						If (dataTypeName = "DATE" OrElse dataTypeName = "date") AndAlso
							dataType = GetType(Date) Then

							valueFunction = AddressOf GetDate
						End If

					Case NameOf(DateTimeOffset)

						' "timestamp with time zone" also starts with "time", so this test accepts
						' both timestamp and time variants. The inner StartsWith check then
						' separates them.
						If dataTypeName?.StartsWith("time", StringComparison.Ordinal) AndAlso
							dataTypeName.EndsWith("with time zone", StringComparison.Ordinal) Then

							' The timestamp variant is remapped only for the PostgreSqlNet
							' provider. For other providers it keeps GetDateTimeOffset, while the
							' plain time variant goes to GetPgSqlTimeTz for every provider.
							If dataTypeName.StartsWith("timestamp", StringComparison.Ordinal) Then
								'PostgreSQL
								If providerType = DbProviderType.PostgreSqlNet Then
									valueFunction = AddressOf GetPgSqlTimeStampTz
								End If
							Else

								valueFunction = AddressOf GetPgSqlTimeTz
							End If

						ElseIf dataTypeName = "timetz" Then
							valueFunction = AddressOf GetPgSqlTimeTz
						End If

					Case NameOf([TimeSpan])

						If dataTypeName = "interval" AndAlso providerType = DbProviderType.PostgreSqlNet Then

							valueFunction = AddressOf GetPgSqlInterval
						End If

				End Select

				' Every type found in ValueFunctions returns here. The name lookup and the
				' namespace check below are reached only for types without an exact entry.
				Return valueFunction

			End If

			' Only the type's Name is matched, ignoring case and namespace, so any type named
			' MySqlDateTime from any assembly takes this path.
			If SpecificValueFunctions.TryGetValue(dataType.Name, valueFunction) Then

				If (dataTypeName = "DATE" OrElse dataTypeName = "date") Then

					Select Case dataType.Name

						Case MySqlDateTime

							valueFunction = AddressOf GetMySqlDate
					End Select
				End If

				Return valueFunction
			End If

			' Only an exact namespace of "NpgsqlTypes" matches, not its sub-namespaces. Values of
			' those types are stored as their ToString text.
			Select Case dataType.Namespace

				Case NpgsqlTypes

					Return AddressOf GetToString

			End Select

			Return AddressOf GetTypedValue

		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Function GetTypedValue(value As Object, context As IDbReaderColumnContext) As Object

			' The value must not be Nothing, because GetType is called on it. DBNull.Value has no
			' entry and falls through to GetValue(Object) unchanged.
			Dim valueType As Type = value.GetType()

			'we use TryGetValue to avoid double search in the Dictionary
			Dim valueFunction As DbReaderValueFunction = Nothing

			If ValueFunctions.TryGetValue(valueType, valueFunction) Then

				Return valueFunction(value, context)
			End If

			If SpecificValueFunctions.TryGetValue(valueType.Name, valueFunction) Then

				' The name-matched function is stored in the column context so later cells of the
				' column call it directly. Functions found by exact type are not stored and are
				' looked up again for each value.
				If context IsNot Nothing Then
					context.GetValue = valueFunction
				End If

				Return valueFunction(value, context)

			End If

			' Nothing matched, so the value is returned unchanged through the Object overload.
			Return GetValue(value, context)

		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As String, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Char, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Boolean, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Short, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As UShort, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As SByte, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Byte, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Integer, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As UInteger, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Long, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As ULong, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Single, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Double, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Decimal, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Date, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As DateTimeOffset, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As TimeSpan, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value() As Byte, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As BitArray, context As IDbReaderColumnContext) As Object
			Return DbDataReaderCommonFunctions.ToBitString(value)
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetValue(value As Guid, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetMySqlDateValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetMySqlDateTimeValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetPgSqlTimeStampTzValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetPgSqlTimeTzValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetPgSqlIntervalValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetDictionaryValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Overridable Function GetListValue(value As Object, context As IDbReaderColumnContext) As Object
			Return value
		End Function

		''' <summary>
		''' The default conversion function It returns the value.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => value</comment>
		''' <comment>21 => 21</comment>
		''' <comment>Nothing => Nothing</comment>
		Friend Function GetObject(value As Object, context As IDbReaderColumnContext) As Object

			' The argument is typed as Object, so this always uses GetValue(Object). Typed
			' overloads that a subclass overrides are not reached from here.
			Return GetValue(value, context)

		End Function

		''' <summary>
		''' Convert value to String type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => value.ToString()</comment>
		''' <comment>21 => "21"</comment>
		''' <comment>Nothing => Throw NullReferenceException</comment>
		''' <exception cref="NullReferenceException">value is null.</exception>
		Friend Function GetToString(value As Object, context As IDbReaderColumnContext) As Object

			' The text goes through GetValue(String), so a subclass's String override also applies
			' to these values.
			Return GetValue(value.ToString(), context)

		End Function

		''' <summary>
		''' Convert value to String type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, String)</comment>
		''' <comment>21 => "21"</comment>
		''' <comment>Nothing => Nothing</comment>
		Friend Function GetString(value As Object, context As IDbReaderColumnContext) As Object

			' A value that is already a String passes as is, and Nothing stays Nothing. Other
			' values use VB conversion rules.
			Return GetValue(CType(value, String), context)

		End Function

		''' <summary>
		''' Convert value to a specified stype.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Char)</comment>
		''' <comment>21 => Throw InvalidCastException</comment>
		''' <comment>True => Throw InvalidCastException</comment>
		''' <comment>"21" => "2"c</comment>
		''' <comment>Nothing => Nothing Chr(0)</comment>
		Friend Function GetChar(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Char), context)

		End Function

		''' <summary>
		''' Convert value to a specified stype.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Boolean)</comment>
		''' <comment>1L => True</comment>
		''' <comment>"true" => True</comment>
		''' <comment>Nothing => Nothing false</comment>
		Friend Function GetBoolean(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Boolean), context)

		End Function

		''' <summary>
		''' Convert value to a specified stype.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, SByte)</comment>
		''' <comment>"21" => 21</comment>
		''' <comment>Nothing => Nothing 0</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to SByte.</exception>
		''' <exception cref="OverflowException">value is outside the range of a SByte.</exception>
		Friend Function GetSByte(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, SByte), context)

		End Function

		''' <summary>
		''' Convert value to a specified stype.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Byte)</comment>
		''' <comment>"21" => 21</comment>
		''' <comment>Nothing => Nothing 0</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Byte.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Byte.</exception>
		Friend Function GetByte(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Byte), context)

		End Function

		''' <summary>
		''' Convert value to a specified stype.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Short)</comment>
		''' <comment>"21" => 21S</comment>
		''' <comment>Nothing => Nothing 0S</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Short.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Short.</exception>
		Friend Function GetInt16(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Short), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Integer)</comment>
		''' <comment>"21" => 21</comment>
		''' <comment>Nothing => Nothing 0</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Integer.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Integer.</exception>
		Friend Function GetInt32(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Integer), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Long)</comment>
		''' <comment>"21" => 21L</comment>
		''' <comment>Nothing => Nothing 0L</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Long.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Long.</exception>
		Friend Function GetInt64(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Long), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, UShort)</comment>
		''' <comment>"21" => 21US</comment>
		''' <comment>Nothing => Nothing 0US</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to UInt16.</exception>
		''' <exception cref="OverflowException">value is outside the range of a UInt16.</exception>
		Friend Function GetUInt16(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, UShort), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, UInteger)</comment>
		''' <comment>"21" => 21UI</comment>
		''' <comment>Nothing => Nothing 0UI</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to UInt32.</exception>
		''' <exception cref="OverflowException">value is outside the range of a UInt32.</exception>
		Friend Function GetUInt32(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, UInteger), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, ULong)</comment>
		''' <comment>21 => 21UL</comment>
		''' <comment>"21" => 21UL</comment>
		''' <comment>Nothing => Nothing 0UL</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to UInt64.</exception>
		''' <exception cref="OverflowException">value is outside the range of a UInt64.</exception>
		Friend Function GetUInt64(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, ULong), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Single)</comment>
		''' <comment>"21.15" => 21.15f</comment>
		''' <comment>Nothing => Nothing 0f</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Single.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Single.</exception>
		Friend Function GetFloat(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Single), context)

		End Function

		''' <summary>
		''' Convert value to Double type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>
		''' value => CType(value, Double)    
		''' <para>"21.15" => 21.15</para>
		''' <para>Nothing => Nothing 0.0</para>
		''' </returns>
		''' <exception cref="InvalidCastException">value cannot be cast to Double.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Double.</exception>
		Friend Function GetDouble(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Double), context)

		End Function

		''' <summary>
		''' Convert value to a specified type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Decimal)</comment>
		''' <comment>21.156 => 21.156D</comment>
		''' <comment>Nothing => Nothing 0D</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to Decimal.</exception>
		''' <exception cref="OverflowException">value is outside the range of a Decimal.</exception>
		Friend Function GetDecimal(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Decimal), context)

		End Function

		''' <summary>
		''' Convert value to type Date type for Date;
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Function GetDate(value As Object, context As IDbReaderColumnContext) As Object
			' This performs the same conversion as GetDateTime. GetValueFunction picks it for DATE
			' columns.
			Return GetValue(CType(value, Date), context)
		End Function

		''' <summary>
		''' Convert value to Date type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		Friend Function GetDateTime(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Date), context)

		End Function

		''' <summary>
		''' Convert value to DateTimeOffset type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, DateTimeOffset)</comment>
		''' <comment>21 => Throw InvalidCastException</comment>
		''' <comment>Nothing => Nothing 0001-01-01T00:00:00Z</comment>
		''' <exception cref="InvalidCastException">value cannot be cast to DateTimeOffset.</exception>
		Friend Function GetDateTimeOffset(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, DateTimeOffset), context)

		End Function

		''' <summary>
		''' Convert value to TimeSpan type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, TimeSpan)</comment>
		''' <comment>21 => Throw InvalidCastException</comment>
		''' <comment>Nothing => 00:00:00</comment>
		Friend Function GetTimeSpan(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, TimeSpan), context)

		End Function

		''' <summary>
		''' Convert value to Guid type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>
		''' value => CType(value, Guid)
		''' <para>21 => Throw InvalidCastException</para>
		''' <para>Nothing => Nothing 00000000-0000-0000-0000-000000000000</para></returns>
		''' <exception cref="InvalidCastException">value cannot be cast to Guid.</exception>
		Friend Function GetGuid(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Guid), context)

		End Function

		''' <summary>
		''' Convert value to Byte() type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, Byte())</comment>
		''' <comment>21 => Throw InvalidCastException</comment>
		''' <comment>Nothing => Nothing Nothing</comment>
		Friend Function GetBytes(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, Byte()), context)

		End Function

		''' <summary>
		''' Convert value to BitArray type.
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>Comment => Result</returns>
		''' <comment>value => CType(value, BitArray)</comment>
		''' <comment>21 => Throw InvalidCastException</comment>
		''' <comment>Nothing => Nothing Nothing</comment>
		Friend Function GetBitArray(value As Object, context As IDbReaderColumnContext) As Object

			Return GetValue(CType(value, BitArray), context)

		End Function

		''' <summary>
		''' Convert the value to MySqlDate type 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetMySqlDate(value As Object, context As IDbReaderColumnContext) As Object

			Return GetMySqlDateValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to MySqlDateTime type 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetMySqlDateTime(value As Object, context As IDbReaderColumnContext) As Object

			Return GetMySqlDateTimeValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to PgSqlTimeStampTz type that is equivalent of .NET DateTimeOffset 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetPgSqlTimeStampTz(value As Object, context As IDbReaderColumnContext) As Object

			Return GetPgSqlTimeStampTzValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to PgSqlTimeTz type that is equivalent of .NET DateTimeOffset 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetPgSqlTimeTz(value As Object, context As IDbReaderColumnContext) As Object

			Return GetPgSqlTimeTzValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to PgSqlInterval type that is equivalent of .NET TimeSpan 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetPgSqlInterval(value As Object, context As IDbReaderColumnContext) As Object

			Return GetPgSqlIntervalValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to Dictionary(Of String, Object) type 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetDictionary(value As Object, context As IDbReaderColumnContext) As Object

			Return GetDictionaryValue(value, context)

		End Function

		''' <summary>
		''' Convert the value to List(Of Object) type 
		''' </summary>
		''' <param name="value">The value to process.</param>
		''' <param name="context">DataReader column related context</param>
		''' <returns>value=>value</returns>
		Friend Function GetList(value As Object, context As IDbReaderColumnContext) As Object

			Return GetListValue(value, context)

		End Function

	End Class

	Friend NotInheritable Class DbDataReaderToArray
		Private Shared _CommonReaderFunctions As DbDataReaderAdaptiveFunctions
		Private Shared _ListObjectReaderFunctions As DbDataReaderListObjectFunctions
		Private Shared _PivotTableReaderFunctions As DbDataReaderPivotTableFunctions

		Private Sub New()
		End Sub

		''' <summary>
		''' Each shared functions object is created on first access and then reused by every later
		''' caller.
		''' </summary>
		Friend Shared ReadOnly Property CommonReaderFunctions As DbDataReaderAdaptiveFunctions
			Get
				If _CommonReaderFunctions Is Nothing Then
					_CommonReaderFunctions = New DbDataReaderAdaptiveFunctions
				End If
				Return _CommonReaderFunctions
			End Get
		End Property

		Friend Shared ReadOnly Property ListObjectReaderFunctions As DbDataReaderListObjectFunctions
			Get
				If _ListObjectReaderFunctions Is Nothing Then
					_ListObjectReaderFunctions = New DbDataReaderListObjectFunctions
				End If
				Return _ListObjectReaderFunctions
			End Get
		End Property

		Friend Shared ReadOnly Property PivotTableReaderFunctions As DbDataReaderPivotTableFunctions
			Get
				If _PivotTableReaderFunctions Is Nothing Then
					_PivotTableReaderFunctions = New DbDataReaderPivotTableFunctions
				End If
				Return _PivotTableReaderFunctions
			End Get
		End Property


		''' <summary>
		''' Whether to set DataColumnNames list from the DataReader and
		''' configure GetValue funcion for every column
		''' </summary>
		Friend Shared Sub ReadToArray(reader As Common.DbDataReader, ByRef data As DataContainer)

			' A missing reader leaves data untouched. Otherwise data must not be Nothing, because
			' its members are read and assigned below.
			If reader Is Nothing Then
				Exit Sub
			End If

			' This is the last column index, so -1 means the result has no columns. In that case
			' data is left untouched.
			Dim recordColumnsCount = reader.FieldCount - 1

			'If there are columns in Reader
			If recordColumnsCount <> -1 Then

				' Without a provider, the column functions are chosen with NotInitialized, so the
				' PostgreSQL-only remappings are not applied.
				Dim providerType As DbProviderType = If(data.Provider?.ProviderType, DbProviderType.NotInitialized)

				Dim readerWrapper As New DbDataReaderWrapper(reader, providerType)

				' Column types are configured from data.FieldTypes before any row is read.
				readerWrapper.ConfigureReaderColumns(data.FieldTypes)

				Dim values As New List(Of Collections.Generic.IList(Of Object))
				' All rows are read into memory before the column contexts are built, so the
				' sampling below can inspect values already read.
				Do While reader.Read()

					' VB array bounds are upper indexes, so this holds FieldCount elements. For
					' example, 3 fields gives recordColumnsCount 2 and indexes 0 to 2. A new array
					' is made per row because each one is kept in values.
					Dim value(recordColumnsCount) As Object

					readerWrapper.GetValues(value)

					values.Add(value)

				Loop

				Dim valuesQuoted As Boolean = False

				' When the caller supplied no functions object, the shared adaptive one is used.
				' It returns most values unchanged.
				If data.DataReaderFunctions Is Nothing Then
					data.DataReaderFunctions = CommonReaderFunctions
				Else
					' TypeOf also accepts subclasses, so any derived list-object functions turn on
					' quoting and the sampling below.
					If TypeOf data.DataReaderFunctions Is DbDataReaderListObjectFunctions Then

						valuesQuoted = True

						With CType(data.DataReaderFunctions, DbDataReaderListObjectFunctions)

							' The quoting setting of the functions object is copied onto the
							' container.
							data.ValuesQuoted = .ValuesQuoted

							If data.Provider IsNot Nothing Then

								' The prefix written before binary values depends on the server.
								' PostgreSQL gets "\x", Oracle gets no prefix, and every other
								' server, or no provider at all, gets "0x".
								Select Case data.Provider.ServerType

									Case DbServerType.PostgreSQL
										.BinaryPrefix = "\x"
									Case DbServerType.Oracle
										.BinaryPrefix = ""
									Case Else
										.BinaryPrefix = "0x"
								End Select
							Else
								.BinaryPrefix = "0x"
							End If
						End With

					End If

				End If

				data.DataReaderColumnNames = readerWrapper.ColumnNames
				data.DataReaderColumnTypeNames = readerWrapper.DataTypeNames
				data.DataReaderColumnTypes = readerWrapper.DataTypes

				' Only the first rows are sampled. For example, 5 rows gives 5 checks per column,
				' and 100 rows gives 20.
				Dim checkCount As Integer = If(values.Count < 20, values.Count, 20)

				' The array is sized from FieldCount while the loop runs over ColumnNames, so both
				' are expected to have the same length.
				data.DataReaderColumnContexts = New DbReaderColumnContext(reader.FieldCount - 1) {}

				For i As Integer = 0 To readerWrapper.ColumnNames.Length - 1

					Dim columnContext As New DbReaderColumnContext
					data.DataReaderColumnContexts(i) = columnContext
					' The function is chosen once per column from its .NET type, database type
					' name and provider. The chosen functions object can override
					' GetValueFunction.
					columnContext.GetValue = data.DataReaderFunctions.GetValueFunction(readerWrapper.DataTypes(i), readerWrapper.DataTypeNames(i), readerWrapper.ProviderType)

					' Sampling runs only for list-object output. Each loop stops at the first
					' sampled value for which the context's check returns True. Cells of another
					' runtime type, such as DBNull, are skipped.
					If valuesQuoted Then

						Select Case readerWrapper.DataTypes(i).Name

							Case NameOf([DateTime])

								For j As Integer = 0 To checkCount - 1

									' Rows are sampled in read order, starting with the first.
									Dim val As Object = values(j)(i)
									If TypeOf val Is DateTime Then
										If columnContext.CheckDateTimeValue(CDate(val)) Then

											Exit For
										End If
									End If
								Next

							Case NameOf(DateTimeOffset)

								For j As Integer = 0 To checkCount - 1

									Dim val As Object = values(j)(i)
									If TypeOf val Is DateTimeOffset Then
										If columnContext.CheckDateTimeOffsetValue(CType(val, DateTimeOffset)) Then

											Exit For
										End If
									End If
								Next

							Case NameOf([TimeSpan])

								For j As Integer = 0 To checkCount - 1

									Dim val As Object = values(j)(i)
									If TypeOf val Is TimeSpan Then
										If columnContext.CheckTimeSpanValue(CType(val, TimeSpan)) Then

											Exit For
										End If
									End If
								Next

						End Select

					End If

				Next

				' Properties are set only after column names, types and contexts are stored on
				' data. The row values are converted after that.
				DataContainer.SetContainerProperties(data)

				DataContainer.ConvertValuesToArray(data, values)

			End If

		End Sub

	End Class

	''' <summary>
	''' Formats values for pivot-table output. A TimeSpan becomes hours:minutes:seconds text, and
	''' dictionary and list cells become Nothing.
	''' </summary>
	Friend Class DbDataReaderPivotTableFunctions
		Inherits DbDataReaderAdaptiveFunctions

		Friend Overrides Function GetValue(value As TimeSpan, context As IDbReaderColumnContext) As Object

			' A negative span is written as a leading minus sign followed by its length.
			Dim sign As String = If(value < TimeSpan.Zero, "-", "")
			value = value.Duration()

			' Spans of a day or more are written with total hours instead of days. For example,
			' 1.02:03:04 has TotalHours 26.05, which prints as "26:03:04".
			If value.TotalHours >= 24 Then

				' Truncate drops the partial hour, and the minutes and seconds come from the
				' span's own components.
				Return String.Format(CultureInfo.InvariantCulture, "{0}{1}:{2:mm}:{2:ss}", sign, CInt(Math.Truncate(value.TotalHours)), value)
			Else

				' Shorter spans use two-digit fields. For example, 5 h 7 min 9 s prints as
				' "05:07:09". Fractional seconds are dropped in both branches.
				Return sign & value.ToString("hh':'mm':'ss", CultureInfo.InvariantCulture)

			End If

		End Function

		''' <summary>
		''' Dictionary cells carry no value in pivot output.
		''' </summary>
		Friend Overrides Function GetDictionaryValue(value As Object, context As IDbReaderColumnContext) As Object
			Return Nothing
		End Function

		''' <summary>
		''' List cells carry no value in pivot output.
		''' </summary>
		Friend Overrides Function GetListValue(value As Object, context As IDbReaderColumnContext) As Object
			Return Nothing
		End Function

	End Class

End Namespace
