#Region "Imports"
Imports System.Text

#End Region

Namespace DbCore
	''' <summary>
	''' Provides methods to compare database object info objects based on their FriendlyName
	''' </summary>
	Friend Class DbObjectInfoComparer : Implements IComparer(Of DbObjectInfo)

		Public Function Compare(ByVal x As DbObjectInfo, ByVal y As DbObjectInfo) As Integer _
		 Implements IComparer(Of DbObjectInfo).Compare
			' Nothing arguments throw. A Nothing FriendlyName sorts before any other, and names
			' compare case-insensitively.
			If x Is Nothing Then Throw New ArgumentNullException(NameOf(x))
			If y Is Nothing Then Throw New ArgumentNullException(NameOf(y))
			Return String.Compare(x.FriendlyName, y.FriendlyName, StringComparison.OrdinalIgnoreCase)
		End Function
	End Class

	''' <summary>
	''' This is the parent class for all database object info classes
	''' It exposes a TranslatedName property for use in queries.
	''' </summary>
	Friend Class DbObjectInfo : Implements IDbObjectInfo
		Private _FriendlyName As String
		Private _ObjectSchema As String
		Private _ObjectName As String
		Private _ObjectCode As String
		Private _ObjectType As DbObjectType
		Private _RoutineName As String
		Private _SpecificName As String
		Private _InsertProcedure As String
		Private _UpdateProcedure As String
		Private _DeleteProcedure As String


		Private _TranslatedName As String
		Private _TranslatedDescription As String
		Private _TranslatedComment As String

		Friend Sub New()
			' DirectCast selects the String overload, since a bare Nothing would be ambiguous with
			' the DbObjectTypeKind one. The type is empty and FriendlyName stays Nothing.
			_ObjectType = New DbObjectType(DirectCast(Nothing, String))
		End Sub

		Friend Sub New(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String)
			_ObjectSchema = schema
			_ObjectName = name
			_ObjectCode = code
			_ObjectType = New DbObjectType(typeName)
			' FriendlyName is schema.name, or just the name when there is no schema.
			' SetQueryObject repeats this rule.
			_FriendlyName = If(String.IsNullOrEmpty(schema), name, schema & "." & name)
		End Sub

		Friend Sub New(ByVal objectInfo As IDbObjectInfo)
			' A Nothing argument gives an object with all four values Nothing.
			Me.New(objectInfo?.ObjectSchema, objectInfo?.ObjectName, objectInfo?.ObjectCode, objectInfo?.ObjectType.TypeName)
		End Sub

		''' <summary>
		''' Override this method to handle properties that change automatically.
		''' </summary>
		Private Protected Overridable Sub QueryObjectChanged()
		End Sub

		Friend Sub CopyFromObjectInfo(ByVal objectInfo As IDbObjectInfo)
			If objectInfo IsNot Nothing Then
				InsertProcedure = objectInfo.InsertProcedure
				UpdateProcedure = objectInfo.UpdateProcedure
				DeleteProcedure = objectInfo.DeleteProcedure
				TranslatedName = objectInfo.TranslatedName
				TranslatedDescription = objectInfo.TranslatedDescription
				TranslatedComment = objectInfo.TranslatedComment
				' Edit procedures and translated texts are assigned before SetQueryObject, so
				' QueryObjectChanged runs with them in place. Routine and specific names are
				' copied after it. A Nothing argument is a no-op.
				SetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName, objectInfo.ObjectCode, objectInfo.ObjectType.TypeName)
				RoutineName = objectInfo.RoutineName
				SpecificName = objectInfo.SpecificName
			End If
		End Sub

		Private Sub IDbObjectInfo_CopyFromObjectInfo(ByVal objectInfo As IDbObjectInfo) Implements IDbObjectInfo.CopyFromObjectInfo
			Me.CopyFromObjectInfo(objectInfo)
		End Sub

		Friend Sub SetQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String)
			' Comparison is ordinal. When all four values match, nothing is updated and
			' QueryObjectChanged is not raised. A type name differing only in case passes this
			' check, but the TypeName setter keeps the existing spelling.
			If Not String.Equals(_ObjectName, name, StringComparison.Ordinal) _
			 OrElse Not String.Equals(_ObjectCode, code, StringComparison.Ordinal) _
			 OrElse Not String.Equals(_ObjectSchema, schema, StringComparison.Ordinal) _
			 OrElse Not String.Equals(ObjectType.TypeName, typeName, StringComparison.Ordinal) Then
				_ObjectSchema = schema
				_ObjectName = name
				_ObjectCode = code
				ObjectType.TypeName = typeName
				_FriendlyName = If(String.IsNullOrEmpty(schema), name, schema & "." & name)
				QueryObjectChanged()
			End If
		End Sub

		''' <summary>
		''' Stores SQL code as the query object, so its type is code.
		''' </summary>
		Friend Sub SetQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String)
			SetQueryObject(schema, name, code, DbObjectTypeKindExtensions.Name(DbObjectTypeKind.Code))
		End Sub

		Private Sub IDbObjectInfo_SetQueryObject(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal typeName As String) Implements IDbObjectInfo.SetQueryObject
			Me.SetQueryObject(schema, name, code, typeName)
		End Sub

		''' <summary>
		''' This method is used exclusively for pgsql queries
		''' </summary>
		Friend Sub ClearObjectCode()
			_ObjectCode = Nothing
		End Sub

		''' <summary>
		''' Gets the schema qualified name of the database object
		''' </summary>
		Public ReadOnly Property FriendlyName As String
			Get
				Return _FriendlyName
			End Get
		End Property

		''' <summary>
		''' Gets the schema name of the database object
		''' </summary>
		Public ReadOnly Property ObjectSchema As String Implements IDbObjectInfo.ObjectSchema
			Get
				Return _ObjectSchema
			End Get
		End Property

		Public ReadOnly Property ObjectName As String Implements IDbObjectInfo.ObjectName
			Get
				Return _ObjectName
			End Get
		End Property

		''' <summary>
		''' Gets the object id (SQL Server), the CHECKSUM of the query object (OData) or the CHECKSUM of the command values or the range address
		''' </summary>
		Public ReadOnly Property ObjectCode As String Implements IDbObjectInfo.ObjectCode
			Get
				Return _ObjectCode
			End Get
		End Property

		''' <summary>
		''' Gets the type of the query object
		''' </summary>
		Friend ReadOnly Property ObjectType As DbObjectType Implements IDbObjectInfo.ObjectType
			Get
				Return _ObjectType
			End Get
		End Property

		''' <summary>
		''' Gets or sets the routine's name
		''' </summary>
		Public Property RoutineName As String Implements IDbObjectInfo.RoutineName
			Get
				Return _RoutineName
			End Get
			Set(value As String)
				_RoutineName = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the routine's specific name (SQL Server only)
		''' </summary>
		Public Property SpecificName As String Implements IDbObjectInfo.SpecificName
			Get
				Return _SpecificName
			End Get
			Set(value As String)
				_SpecificName = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the routine's insert procedure
		''' </summary>
		Public Property InsertProcedure As String Implements IDbObjectInfo.InsertProcedure
			Get
				Return _InsertProcedure
			End Get
			Set(value As String)
				_InsertProcedure = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the routine's update procedure
		''' </summary>
		Public Property UpdateProcedure As String Implements IDbObjectInfo.UpdateProcedure
			Get
				Return _UpdateProcedure
			End Get
			Set(value As String)
				_UpdateProcedure = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the routine's delete procedure
		''' </summary>
		Public Property DeleteProcedure As String Implements IDbObjectInfo.DeleteProcedure
			Get
				Return _DeleteProcedure
			End Get
			Set(value As String)
				_DeleteProcedure = value
			End Set
		End Property

		''' <summary>
		''' Gets whether the edit procedures are the same
		''' </summary>
		Public ReadOnly Property SameEditProcedures As Boolean
			Get
				' Comparison ignores case. Three Nothing procedures count as the same.
				Return String.Equals(InsertProcedure, UpdateProcedure, StringComparison.OrdinalIgnoreCase) _
				 AndAlso String.Equals(InsertProcedure, DeleteProcedure, StringComparison.OrdinalIgnoreCase)
			End Get
		End Property

		''' <summary>
		''' Gets the source content for the query object translated name
		''' </summary>
		Public ReadOnly Property SourceTranslatedName As String
			Get
				' Returns the stored value, which may be Nothing, unlike TranslatedName, which
				' falls back to a computed name.
				Return _TranslatedName
			End Get
		End Property

		''' <summary>
		''' Gets or sets the translated name of the object
		''' </summary>
		Public Property TranslatedName As String Implements IDbObjectInfo.TranslatedName
			Get
				' Order matters. An explicit translated name wins. Without a name or schema the
				' plain name is used. OData and database objects keep the schema before the
				' exclusion check, and excluded types use the bare name. Example: schema dbo and
				' name Run give Run for a macro but dbo.Run for a table.
				If Not String.IsNullOrEmpty(_TranslatedName) Then Return _TranslatedName
				If String.IsNullOrEmpty(ObjectName) Then Return ObjectName
				If String.IsNullOrEmpty(_ObjectSchema) Then Return ObjectName
				If ObjectType.IsOData Then Return _ObjectSchema & "." & _ObjectName
				If ObjectType.IsDbObject Then Return _ObjectSchema & "." & _ObjectName
				If ObjectType.IsExcludeSchemaFromTranslatedName Then Return ObjectName
				Return _ObjectSchema & "." & _ObjectName
			End Get
			Set(ByVal value As String)
				_TranslatedName = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the event description
		''' </summary>
		Public Property TranslatedDescription As String Implements IDbObjectInfo.TranslatedDescription
			Get
				Return _TranslatedDescription
			End Get
			Set(value As String)
				_TranslatedDescription = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the event comment
		''' </summary>
		Public Property TranslatedComment As String Implements IDbObjectInfo.TranslatedComment
			Get
				Return _TranslatedComment
			End Get
			Set(value As String)
				_TranslatedComment = value
			End Set
		End Property

		Friend ReadOnly Property DisplayDescription As String
			Get
				Return ConvertLineBreaks(TranslatedDescription)
			End Get
		End Property

		Friend ReadOnly Property DisplayComment As String
			Get
				Return ConvertLineBreaks(TranslatedComment)
			End Get
		End Property

		''' <summary>
		''' Gets the translated type of the query object
		''' </summary>
		Public ReadOnly Property TranslatedType As String Implements IDbObjectInfo.TranslatedType
			Get
				' OData type names keep their casing, and other types are lowercased.
				If _ObjectType.IsEmpty Then Return Nothing
				If _ObjectType.IsOData Then Return _ObjectType.TypeName
				If _ObjectType.IsCustomCode Then Return "custom code"
				Return ObjectType.TypeName.ToLowerInvariant
			End Get
		End Property

		''' <summary>
		''' Returns the friendly name of the database object.
		''' </summary>
		Public Overrides Function ToString() As String
			Return FriendlyName
		End Function

		''' <summary>
		''' Returns a string converting all line breaks to CR LF sequences.
		''' </summary>
		Friend Shared Function ConvertLineBreaks(ByVal value As String) As String
			' "\r\n" here is four literal characters, since Visual Basic strings have no escapes.
			' A space before CR and a space after LF are also removed: "a " CR "b" becomes "a" CR
			' "b".
			If String.IsNullOrEmpty(value) Then Return value
			Return value.Replace("\r\n", vbCrLf).Replace(PrefixedCr, vbCr).Replace(SuffixedLf, vbLf)
		End Function

		Private Const PrefixedCr As String = " " & vbCr
		Private Const SuffixedLf As String = vbLf & " "

		''' <summary>
		''' Parses the query's url from the source content of the odata query object
		''' </summary>
		Friend Shared Function GetBaseUrl(ByVal url As String) As String
			If String.IsNullOrEmpty(url) Then Return Nothing
			Dim iStart As Integer = url.IndexOf("https://", StringComparison.Ordinal)
			If iStart < 0 Then iStart = url.IndexOf("http://", StringComparison.Ordinal)
			If iStart < 0 Then iStart = 0
			Dim iEnd As Integer = url.IndexOfAny(New Char() {"?"c, "#"c, ";"c, "$"c, " "c, ControlChars.Cr, ControlChars.Lf}, iStart)
			If iStart = 0 AndAlso iEnd < 0 Then Return url
			If iEnd < 0 Then iEnd = url.Length
			url = url.Substring(iStart, iEnd - iStart).TrimEnd
			Return url
		End Function

		''' <summary>
		''' Expands {$url}
		''' </summary>
		Friend Shared Function ExpandUrl(ByVal url As String, ByVal baseUrl As String) As String
			' An empty base URL leaves the {$url} placeholder in place.
			If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(baseUrl) Then Return url
			Return url.Replace("{$url}", baseUrl)
		End Function

		''' <summary>
		''' Sets the RestSettings column
		''' </summary>
		Friend Sub SetRestSettings(ByVal createUrl As String, ByVal updateUrl As String, ByVal deleteUrl As String, ByVal body As String, ByVal columns As String)
			' Columns and body are appended only to the create and update URLs, and the delete URL
			' stays bare. This matches the format ParseUrl reads back.
			Dim value As String = If(String.IsNullOrEmpty(columns), Nothing, ";columns=" & columns) & If(String.IsNullOrEmpty(body), Nothing, vbLf & vbLf & body)
			InsertProcedure = If(String.IsNullOrEmpty(value), createUrl, createUrl & value)
			UpdateProcedure = If(String.IsNullOrEmpty(value), updateUrl, updateUrl & value)
			DeleteProcedure = deleteUrl
		End Sub

		''' <summary>
		''' Gets the RestSettings column
		''' </summary>
		Friend Sub GetRestSettings(ByRef createUrl As String, ByRef updateUrl As String, ByRef deleteUrl As String, ByRef body As String, ByRef columns As String)
			' Create and update URLs are parsed into the same body and columns, so values found in
			' the update URL replace those from the create URL. The delete URL is returned
			' unparsed.
			createUrl = InsertProcedure
			updateUrl = UpdateProcedure
			deleteUrl = DeleteProcedure
			ParseUrl(createUrl, body, columns)
			ParseUrl(updateUrl, body, columns)
		End Sub

		''' <summary>
		''' Parses the url into the url and optional body and parses out the url's columns from the url if it's a table or view
		''' </summary>
		Friend Shared Sub ParseUrl(ByRef url As String, ByRef body As String, ByRef columns As String)
			If Not String.IsNullOrEmpty(url) Then
				' Split off the body and any content after CR or LF
				Dim p As Integer = url.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
				If p > 0 Then
					' The line break kind (LF, CRLF or CR) is taken from the first break found, so
					' the blank line is searched with that same break.
					Dim crlf As String = If(url(p) = vbLf, vbLf, If(p < url.Length - 1 AndAlso url(p + 1) = vbLf, vbCrLf, vbCr))
					p = url.IndexOf(crlf + crlf)
					If p > 0 Then
						body = url.Substring(p + crlf.Length + crlf.Length).Trim
						url = url.Substring(0, p)
					End If
					' Anything after the first remaining line break, such as headers, is dropped.
					p = url.IndexOf(crlf)
					If p > 0 Then
						url = url.Substring(0, p)
					End If
				End If
				' Drops a trailing " HTTP/1.1" from a request line.
				p = url.IndexOf(" HTTP/1.1", StringComparison.Ordinal)
				If p > 0 Then url = url.Substring(0, p).TrimEnd
				p = url.IndexOf(";"c)
				If p >= 0 Then
					Dim u As String = url.Substring(p)
					url = url.Substring(0, p)
					p = u.IndexOf(";columns=", StringComparison.OrdinalIgnoreCase)
					If p >= 0 Then
						' 9 is the length of ";columns=". The list runs to the next semicolon or
						' to the end.
						columns = u.Substring(p + 9)
						p = columns.IndexOf(";"c)
						If p > 0 Then columns = columns.Substring(0, p)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Compares both objects for equality by their schema, name, type and code
		''' </summary>
		Friend Shared Function EqualSchemaNameTypeCode(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
			Return EqualSchemaNameType(objA, objB) AndAlso String.Equals(objA?.ObjectCode, objB?.ObjectCode, StringComparison.Ordinal)
		End Function

		''' <summary>
		''' Compares both objects for equality by their schema, name and type
		''' </summary>
		Friend Shared Function EqualSchemaNameType(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
			Return String.Equals(objA?.ObjectName, objB?.ObjectName, StringComparison.Ordinal) AndAlso EqualSchemaType(objA, objB)
		End Function

		''' <summary>
		''' Compares both objects for equality by their schema and name
		''' </summary>
		Friend Shared Function EqualSchemaName(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
			If Not String.Equals(objA?.ObjectName, objB?.ObjectName, StringComparison.Ordinal) Then Return False
			Return String.Equals(objA?.ObjectSchema, objB?.ObjectSchema, StringComparison.Ordinal)
		End Function

		''' <summary>
		''' Compares both objects for equality by their schema and type
		''' </summary>
		Friend Shared Function EqualSchemaType(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
			' Two Nothing objects compare equal. Type names compare ignoring case, schemas
			' ordinally.
			If Not DbObjectType.Equals(objA?.ObjectType, objB?.ObjectType) Then Return False
			Return String.Equals(objA?.ObjectSchema, objB?.ObjectSchema, StringComparison.Ordinal)
		End Function

		''' <summary>
		''' Compares both commands for equality
		''' </summary>
		Friend Shared Function EqualCommandText(ByVal objA As String, ByVal objB As String) As Boolean
			If String.Equals(objA, objB, StringComparison.Ordinal) Then Return True
			If String.IsNullOrEmpty(objA) OrElse String.IsNullOrEmpty(objB) Then Return False
			' Only spaces are ignored, not tabs or line breaks, so "a = b" equals "a=b". Nothing
			' and an empty string are not equal.
			Return String.Equals(objA.Replace(" ", ""), objB.Replace(" ", ""), StringComparison.Ordinal)
		End Function

	End Class

	''' <summary>
	''' Represents the type details of a database object
	''' </summary>
	<DebuggerDisplay("{TypeName}")>
	Friend Class DbObjectType
		''' <summary>
		''' TypeName and TypeKind are kept in step. Setting one recomputes the other, and
		''' TypeChanged runs only on an actual change.
		''' </summary>
		Private ReadOnly TypeChanged As Action
		Private _TypeName As String
		Private _TypeKind As DbObjectTypeKind

		''' <summary>
		''' Compares both DbObjectType objects for equality
		''' </summary>
		Public Overloads Shared Function Equals(ByVal typeA As DbObjectType, ByVal typeB As DbObjectType) As Boolean
			' Types are equal by name, ignoring case. Two Nothing types are equal.
			Return String.Equals(typeA?.TypeName, typeB?.TypeName, StringComparison.OrdinalIgnoreCase)
		End Function

		Public Overloads Function Equals(ByVal objectType As DbObjectType) As Boolean
			Return Equals(Me, objectType)
		End Function

		Public Overloads Function Equals(ByVal typeName As String) As Boolean
			Return String.Equals(_TypeName, typeName, StringComparison.OrdinalIgnoreCase)
		End Function

		Public Sub New()
		End Sub

		Public Sub New(ByVal typeName As String)
			Me.TypeName = typeName
		End Sub

		Public Sub New(ByVal typeKind As DbObjectTypeKind)
			' If typeKind equals the field's default value, the setter sees no change and TypeName
			' stays Nothing.
			Me.TypeKind = typeKind
		End Sub

		Public Sub New(ByVal typeName As String, ByVal typeChangedHandler As Action)
			' Fields are set directly, so the handler is not invoked during construction.
			_TypeName = typeName
			_TypeKind = DbObjectTypes.GetTypeKind(typeName)
			TypeChanged = typeChangedHandler
		End Sub

		Public Overrides Function ToString() As String
			Return TypeName
		End Function

		Public Property TypeName As String
			Get
				Return _TypeName
			End Get
			Set(ByVal value As String)
				' Case-only changes are ignored, so neither the kind nor the handler is touched.
				If Not String.Equals(value, _TypeName, StringComparison.OrdinalIgnoreCase) Then
					_TypeName = value
					_TypeKind = DbObjectTypes.GetTypeKind(value)
					If TypeChanged IsNot Nothing Then TypeChanged.Invoke()
				End If
			End Set
		End Property

		Public Property TypeKind As DbObjectTypeKind
			Get
				Return _TypeKind
			End Get
			Set(value As DbObjectTypeKind)
				If value <> _TypeKind Then
					_TypeKind = value
					_TypeName = DbObjectTypeKindExtensions.Name(value)
					If TypeChanged IsNot Nothing Then TypeChanged.Invoke()
				End If
			End Set
		End Property

		Public ReadOnly Property IsEmpty As Boolean
			Get
				Return String.IsNullOrEmpty(_TypeName)
			End Get
		End Property

		Public ReadOnly Property IsQueryListSupported As Boolean
			Get
				Return IsDbObject OrElse IsCode OrElse IsOData OrElse IsEmpty
			End Get
		End Property

		Public ReadOnly Property IsMetadataSupported As Boolean
			Get
				Return IsDbObject OrElse IsCode OrElse IsCustomCode OrElse IsOData OrElse IsHttp OrElse IsText OrElse IsEmpty
			End Get
		End Property

		Public ReadOnly Property IsCommandValuesSupported As Boolean
			Get
				Return IsDbObject OrElse IsCode OrElse IsCustomCode OrElse IsOData OrElse IsHttp OrElse IsText OrElse IsCmd OrElse IsMacro
			End Get
		End Property

		Public ReadOnly Property IsFieldsSupported As Boolean
			Get
				Return IsDbObject OrElse IsCode OrElse IsOData OrElse IsHttp OrElse IsText
			End Get
		End Property

		Public ReadOnly Property IsParametersSupported As Boolean
			Get
				Return IsRoutine OrElse IsOperationImport OrElse IsCode OrElse IsCustomCode OrElse IsHttp OrElse IsText OrElse IsCmd OrElse IsMacro
			End Get
		End Property

		Public ReadOnly Property IsParameterInfoSupported As Boolean
			Get
				Return IsRoutine OrElse IsOperationImport OrElse IsCode OrElse IsCustomCode OrElse IsHttp OrElse IsText
			End Get
		End Property

		Public ReadOnly Property IsObjectCodeSupported As Boolean
			Get
				Return IsCode OrElse IsHttp OrElse IsText OrElse IsCmd OrElse IsMacro
			End Get
		End Property

		Public ReadOnly Property IsQueryTableSupported As Boolean
			Get
				' Text objects and web objects (HTTP and OData) have no query table.
				Return Not IsText AndAlso Not IsWeb
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is an updatable view
		''' </summary>
		Public ReadOnly Property IsUpdatableView As Boolean
			Get
				Return DbObjectTypes.IsDbUpdatableView(_TypeName)
			End Get
		End Property

		''' <summary>
		''' Gets whether the schema isn't used in the translated name for the object.
		''' <remarks> Macros can't be used with a schema, so the translated name is the macro's name </remarks>
		''' <remarks> Commands values and time events are attached to the current worksheet </remarks>
		''' <remarks> Outlook objects are outside of the database </remarks>
		''' </summary>
		Public ReadOnly Property IsExcludeSchemaFromTranslatedName As Boolean
			Get
				Return IsMacro OrElse IsCmd OrElse IsOutlookAppointment OrElse IsOutlookEmail OrElse IsOutlookTask OrElse IsShowSheets OrElse IsHideSheets OrElse IsSelectSheet
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a table or view
		''' </summary>
		Public ReadOnly Property IsTableOrView As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Table OrElse _TypeKind = DbObjectTypeKind.View
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a procedure or function
		''' </summary>
		Public ReadOnly Property IsRoutine As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Procedure OrElse _TypeKind = DbObjectTypeKind.Function
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a procedure, function or code
		''' </summary>
		Public ReadOnly Property IsRoutineOrCode As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Procedure OrElse _TypeKind = DbObjectTypeKind.Function OrElse _TypeKind = DbObjectTypeKind.Code
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a table, view, procedure or function
		''' </summary>
		Public ReadOnly Property IsDbObject As Boolean
			Get
				Return IsTableOrView OrElse IsRoutine
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a table, view, procedure, query, code or custom code object
		''' </summary>
		Public ReadOnly Property IsDb As Boolean
			Get
				Return IsTableOrView OrElse IsRoutine OrElse IsQuery OrElse IsCode OrElse IsCustomCode
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a function import or action import
		''' </summary>
		Public ReadOnly Property IsOperationImport As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.FunctionImport OrElse _TypeKind = DbObjectTypeKind.ActionImport
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is an entity set, a function import or action import
		''' </summary>
		Public ReadOnly Property IsOData As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.EntitySet OrElse _TypeKind = DbObjectTypeKind.FunctionImport OrElse _TypeKind = DbObjectTypeKind.ActionImport
			End Get
		End Property

		''' <summary>
		''' Gets whether the object is a web object
		''' </summary>
		Public ReadOnly Property IsWeb As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Http OrElse IsOData
			End Get
		End Property

		Public ReadOnly Property IsTable As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Table
			End Get
		End Property

		Public ReadOnly Property IsView As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.View
			End Get
		End Property

		Public ReadOnly Property IsProcedure As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Procedure
			End Get
		End Property

		Public ReadOnly Property IsFunction As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Function
			End Get
		End Property

		Public ReadOnly Property IsCode As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Code
			End Get
		End Property

		Public ReadOnly Property IsHttp As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Http
			End Get
		End Property

		Public ReadOnly Property IsText As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Text
			End Get
		End Property

		Public ReadOnly Property IsEntitySet As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.EntitySet
			End Get
		End Property

		Public ReadOnly Property IsFuncionImport As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.FunctionImport
			End Get
		End Property

		Public ReadOnly Property IsActionImport As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.ActionImport
			End Get
		End Property

		Public ReadOnly Property IsCustomCode As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.CustomCode
			End Get
		End Property

		Public ReadOnly Property IsQuery As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Query
			End Get
		End Property

		Public ReadOnly Property IsRange As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Range
			End Get
		End Property

		Public ReadOnly Property IsValues As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Values
			End Get
		End Property

		Public ReadOnly Property IsMenuSeparator As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.MenuSeparator
			End Get
		End Property

		Public ReadOnly Property IsCmd As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Cmd
			End Get
		End Property

		Public ReadOnly Property IsMacro As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Macro
			End Get
		End Property

		Public ReadOnly Property IsShowSheets As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.ShowSheets
			End Get
		End Property

		Public ReadOnly Property IsHideSheets As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.HideSheets
			End Get
		End Property

		Public ReadOnly Property IsSelectSheet As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.SelectSheet
			End Get
		End Property

		Public ReadOnly Property IsRefresh As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Refresh
			End Get
		End Property

		Public ReadOnly Property IsPDF As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Pdf
			End Get
		End Property

		Public ReadOnly Property IsReport As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.Report
			End Get
		End Property

		Public ReadOnly Property IsOutlookAppointment As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.OutlookAppointment
			End Get
		End Property

		Public ReadOnly Property IsOutlookTask As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.OutlookTask
			End Get
		End Property

		Public ReadOnly Property IsOutlookEmail As Boolean
			Get
				Return _TypeKind = DbObjectTypeKind.OutlookEmail
			End Get
		End Property
	End Class

	''' <summary>
	''' Represents a query for the database object query lists
	''' </summary>
	Friend Class DbQueryListInfo : Implements IDbQueryListInfo
		Private _ObjectSchema As String
		Private _ObjectName As String
		Private _Version As String
		Private _TranslatedName As String

		Public Sub New()
		End Sub

		Public Property ObjectSchema As String Implements IDbQueryListInfo.ObjectSchema
			Get
				Return _ObjectSchema
			End Get
			Set(ByVal value As String)
				_ObjectSchema = value
			End Set
		End Property

		Public Property ObjectName As String Implements IDbQueryListInfo.ObjectName
			Get
				Return _ObjectName
			End Get
			Set(ByVal value As String)
				_ObjectName = value
			End Set
		End Property

		Public Property Version As String Implements IDbQueryListInfo.Version
			Get
				Return _Version
			End Get
			Set(value As String)
				_Version = value
			End Set
		End Property

		Public ReadOnly Property QueryObject As String Implements IDbQueryListInfo.QueryObject
			Get
				If String.IsNullOrEmpty(_ObjectSchema) Then Return _ObjectName
				Return _ObjectSchema & "." & _ObjectName
			End Get
		End Property

		Public Property TranslatedName As String Implements IDbQueryListInfo.TranslatedName
			Get
				' Falls back to schema.name, or to the bare name when there is no schema.
				If String.IsNullOrEmpty(_TranslatedName) Then Return QueryObject
				Return _TranslatedName
			End Get
			Set(ByVal value As String)
				_TranslatedName = value
			End Set
		End Property

		Public Overrides Function ToString() As String
			Return QueryObject
		End Function
	End Class

	''' <summary>
	''' Provides methods for parsing array strings into a list of strings and providing lists of strings as array strings.
	''' </summary>
	Friend NotInheritable Class ArrayValueHelper

		Public Sub New()
		End Sub

		''' <summary>
		''' Returns the list of strings parsed from the database value array string
		''' </summary>
		Friend Shared Function GetRibbonArrayStringValues(ByVal value As String) As IList(Of String)
			If String.IsNullOrEmpty(value) Then Return New List(Of String)
			' The quote is the first double or single quote found after index 0, and defaults to a
			' double quote, so ['a','b'] parses with single quotes. Ribbon values have their
			' quotes removed.
			Dim p As Integer = value.IndexOfAny(New Char() {""""c, "'"c}), quote As Char = If(p > 0, value.Chars(p), """"c)
			Return GetArrayStringValues(value, "["c, "]"c, quote, True)
		End Function

		''' <summary>
		''' Returns the list of strings parsed from the database value array string
		''' </summary>
		Friend Shared Function GetSqlArrayStringValues(ByVal value As String) As IList(Of String)
			If String.IsNullOrEmpty(value) Then Return New List(Of String)
			' SQL lists use parentheses and single quotes, and each item keeps its quotes.
			Return GetArrayStringValues(value, "("c, ")"c, "'"c, False)
		End Function

		''' <summary>
		''' Fills the values with the parsed Excel values from the value array string using the excel type
		''' </summary>
		Friend Shared Sub ParseRibbonArray(ByVal value As String, ByVal excelType As DbExcelType, ByVal values As IList(Of Object))
			' The list is cleared first, so empty input leaves it empty. Each item is converted
			' with the given Excel type.
			values.Clear()
			For Each v In GetRibbonArrayStringValues(value)
				values.Add(ExcelValueHelper.ParseSqlValue(v, excelType))
			Next
		End Sub

		''' <summary>
		''' Fills the values with the parsed Sql values from the value array string
		''' </summary>
		Friend Shared Sub ParseSqlArray(ByVal value As String, ByVal excelType As DbExcelType, ByVal values As IList(Of Object))
			values.Clear()
			For Each v In GetSqlArrayStringValues(value)
				values.Add(ExcelValueHelper.ParseSqlValue(v, excelType))
			Next
		End Sub

		''' <summary>
		''' Returns the list of strings parsed from the array string
		''' </summary>
		Friend Shared Function GetArrayStringValues(ByVal value As String, ByVal openBracket As Char, ByVal closeBracket As Char, ByVal quote As Char, ByVal replaceQuotes As Boolean) As IList(Of String)
			Dim values As New List(Of String)
			ParseArrayString(value, openBracket, closeBracket, quote, replaceQuotes, values)
			Return values
		End Function

		''' <summary>
		''' Fills the list of strings with the array string str
		''' </summary>
		Friend Shared Sub ParseArrayString(ByVal value As String, ByVal openBracket As Char, ByVal closeBracket As Char, ByVal quote As Char, ByVal replaceQuotes As Boolean, ByVal values As IList(Of String))
			' Rules, in order: empty input gives an empty list. Input that does not end in the
			' close bracket, or does not start with the open bracket (apart from a SQL "IN ("
			' prefix), is kept as one value as it stands. A bracketed value without a comma is
			' also kept whole, brackets included, so "[a]" gives "[a]".
			values.Clear()
			If String.IsNullOrEmpty(value) Then Return
			If Not value.EndsWith(closeBracket, StringComparison.Ordinal) Then
				values.Add(value)
				Return
			End If
			Dim iNextValue As Integer = 1
			If Not value.StartsWith(openBracket, StringComparison.Ordinal) Then
				' Only the SQL form accepts a leading IN, and only whitespace may sit between IN
				' and the bracket. Anything else leaves iNextValue at 1, so the input is taken
				' whole. In "IN ('a','b')" the values start after index 3.
				If openBracket = "("c AndAlso value.StartsWith("IN", StringComparison.OrdinalIgnoreCase) Then
					For i = 2 To value.Length - 1
						If value.Chars(i) = openBracket Then
							iNextValue = i + 1
							Exit For
						ElseIf Not Char.IsWhiteSpace(value.Chars(i)) Then
							Exit For
						End If
					Next
				End If
				If iNextValue = 1 Then
					values.Add(value)
					Return
				End If
			End If
			If value.IndexOf(","c) < 0 Then
				values.Add(value)
				Return
			End If
			' Without any quote character the inner text is split on commas and trimmed: "[a, b]"
			' gives "a" and "b".
			If value.IndexOf(quote) < 0 Then
				For Each v In value.Substring(iNextValue, value.Length - iNextValue - 1).Split(","c)
					values.Add(v.Trim)
				Next
				Return
			End If
			' Each quote toggles isString, so commas inside quotes are skipped. iLastQuote holds
			' the last quote position and shows whether the current item was quoted. An empty slot
			' between commas yields Nothing.
			Dim iLastQuote As Integer = 0, isString As Boolean = False
			For i = iNextValue To value.Length - 2
				If value.Chars(i) = quote Then
					isString = Not isString
					' With replaceQuotes the opening quote is dropped by moving the item start
					' past it. Without it the item keeps its quotes.
					If isString Then
						If replaceQuotes AndAlso iLastQuote < iNextValue Then iNextValue = i + 1 'This was missing the first empty string array value
					End If
					iLastQuote = i
				ElseIf Not isString Then
					Select Case value.Chars(i)
						Case ","c
							If iNextValue = i Then 'This was missing the first empty string array value
								values.Add(Nothing)
							ElseIf iLastQuote < iNextValue Then ' It starts and/or ends without quotes
								values.Add(value.Substring(iNextValue, i - iNextValue))
							ElseIf replaceQuotes Then ' The value starts and/or ends with quotes and they are replaced with single quotes
								' Example with replaceQuotes and a double quote: ["a","b"] gives a
								' and b, and doubled quotes inside an item collapse to one.
								values.Add(value.Substring(iNextValue, iLastQuote - iNextValue).Replace(quote & quote, quote))
							Else
								' Example in the SQL form: ('a','b') gives 'a' and 'b'. The item
								' runs up to and including its closing quote, so text between that
								' quote and the comma is not kept.
								values.Add(value.Substring(iNextValue, iLastQuote - iNextValue + 1))
							End If
							iNextValue = i + 1
					End Select
				End If
			Next
			' The last item is taken the same way as inside the loop and ends before the close
			' bracket.
			If iNextValue = value.Length - 1 Then ' It ends and starts with commas
				values.Add(Nothing)
			ElseIf iLastQuote < iNextValue Then
				values.Add(value.Substring(iNextValue, value.Length - 1 - iNextValue))
			ElseIf replaceQuotes Then
				values.Add(value.Substring(iNextValue, iLastQuote - iNextValue).Replace(quote & quote, quote))
			Else
				values.Add(value.Substring(iNextValue, iLastQuote - iNextValue + 1))
			End If
		End Sub

		''' <summary>
		''' Returns a array string generated from the values
		''' </summary>
		Friend Shared Function GetArrayString(Of T)(ByVal values As IList(Of T)) As String
			' A single value is written without brackets. ParseArrayString returns unbracketed
			' input as one value, so the two match.
			If values Is Nothing OrElse values.Count = 0 Then
				Return Nothing
			ElseIf values.Count = 1 Then
				Return If(values(0) Is Nothing, Nothing, values(0).ToString)
			End If
			Dim sb As New StringBuilder
			sb.Append("["c)
			For Each value In values
				' Strings containing a double quote are quoted, with the inner quotes doubled.
				' Strings containing a comma are quoted. Nothing leaves an empty slot. Example: a,
				' x,y and Nothing give [a,"x,y",].
				Dim s As String = TryCast(CObj(value), String)
				If value IsNot Nothing Then
					If s Is Nothing Then
						sb.Append(CObj(value))
					ElseIf s.IndexOf(""""c) >= 0 Then
						sb.Append(""""c)
						sb.Append(s.Replace("""", """"""))
						sb.Append(""""c)
					ElseIf s.IndexOf(","c) >= 0 Then
						sb.Append(""""c)
						sb.Append(s)
						sb.Append(""""c)
					Else
						sb.Append(s)
					End If
				End If
				sb.Append(","c)
			Next
			' Drops the comma added after the last value.
			sb.Remove(sb.Length - 1, 1)
			sb.Append("]"c)
			Return sb.ToString
		End Function

		''' <summary>
		''' Returns a sql array string generated from the values
		''' </summary>
		Friend Shared Function GetSqlArrayString(ByVal values As IList(Of Object), ByVal dataTypeProperties As DbDataTypeProperties) As String
			' An empty list gives "()". Each value is formatted with the given data type
			' properties.
			If values.Count = 0 Then Return "()"
			Dim sb As New StringBuilder
			sb.Append("("c)
			For Each value In values
				sb.Append(DbSqlValueHelper.FormatSqlValue(value, dataTypeProperties, True))
				sb.Append(","c)
			Next
			sb.Remove(sb.Length - 1, 1)
			sb.Append(")"c)
			Return sb.ToString
		End Function

	End Class
End Namespace
