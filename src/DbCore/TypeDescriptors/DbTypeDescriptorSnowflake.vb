' Descriptors map Snowflake column types onto the project's common type codes. NUMBER picks a
' narrower standard descriptor from its precision and scale, while the time and timestamp types
' are exchanged over ODBC as strings, and ARRAY, OBJECT and VARIANT are all read as plain text.
Namespace DbCore.TypeDescriptors


	Friend Class DbTypeNumberSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.Decimal)
		End Sub
		''' <summary>
		''' A missing or zero scale counts as an integer, so precision 9 gives Int32 and 18 gives
		''' Int64.
		''' </summary>
		Friend Overrides Function GetSubclass(maxLength As Long?, precision As Integer?, scale As Integer?) As DbTypeDescriptor
			If scale IsNot Nothing AndAlso scale > 0 Then
				' With a fractional scale, precision 10 gives Double, but precision 19 or more, or
				' none, keeps this decimal descriptor.
				Return If(precision Is Nothing, Me, If(precision >= 19, Me, DbTypeDescriptors.Instance.Standard(DbType.Double)))
			End If
			If precision Is Nothing Then Return Me
			If precision < 5 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int16)
			If precision < 10 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int32)
			If precision < 19 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int64)
			' Precision 38 with no scale maps to Int64, while precisions 19 to 37 stay decimal.
			If precision = 38 Then Return DbTypeDescriptors.Instance.Standard(DbType.Int64)
			Return Me
		End Function


	End Class

	Friend Class DbTypeTimeSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.Time)
			ClientType = DbTypeEx.Time
			OdbcType = DbTypeEx.String
		End Sub
	End Class

	Friend Class DbTypeTimeStampSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.DateTime)
			OdbcType = DbTypeEx.String
		End Sub
	End Class

	Friend Class DbTypeTimeStampLtzSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.DateTime)
			OdbcType = DbTypeEx.String
			ParameterSuffix = "::timestamp_ltz"
		End Sub
	End Class

	Friend Class DbTypeTimeStampTzSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.DateTimeOffset)
			' The select cast renders the value with seven fractional digits and a TZH:TZM offset,
			' so the offset survives the string transfer.
			OdbcSelectCastFormat = "TO_VARCHAR({0}, 'YYYY-MM-DDTHH24:MI:SS.FF7TZH:TZM')"
			OdbcType = DbTypeEx.String
		End Sub
	End Class

	Friend Class DbTypeArraySnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.String)
			'If such types exist ART will treat them as text
		End Sub
	End Class

	Friend Class DbTypeObjectSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.String)
			'If such types exist ART will treat them as text
		End Sub
	End Class

	Friend Class DbTypeVariantSnowflake : Inherits DbTypeDescriptor
		Public Sub New()
			MyBase.New(DbTypeEx.String)
			'If such types exist ART will treat them as text
		End Sub
	End Class

End Namespace
