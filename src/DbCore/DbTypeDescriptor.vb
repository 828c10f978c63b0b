' Describes one database column type and how it maps to the three data-provider families: .NET,
' ODBC and OLE DB. A shared lookup delegates to DbTypeDescriptors.Instance to find descriptors.
' Each descriptor keeps a type per provider, select and update flags, and cast format strings, and
' the Friend methods that take a DbDataProviderType pick the variant for that provider. Callers
' first derive the provider family from a command or reader with GetProviderType, then pass it to
' GetParameterType, IsSelectable, IsUpdatable or the cast-format methods. ODBC and OLE DB cast
' formats fall back to the .NET format only while their type still equals NetDbType.
Imports System.Data
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Namespace DbCore
    Friend Class DbTypeDescriptor
        ''' <summary>
        ''' Shared and writable, so a change to either field applies to every caller in the process;
        ''' both start as Binary.
        ''' </summary>
        Friend Shared ClientBinaryType As DbTypeEx = DbTypeEx.Binary
        Friend Shared ClientBinary16Type As DbTypeEx = DbTypeEx.Binary
        ''' <summary>
        ''' Shared registry that resolves type names to descriptors; every GetTypeDescriptor call
        ''' goes through this one object.
        ''' </summary>
        Private Shared ReadOnly Instance As DbCore.TypeDescriptors.DbTypeDescriptors = DbCore.TypeDescriptors.DbTypeDescriptors.Instance

        ''' <summary>
        ''' Pure delegation to the registry; the parameter order here is maxLength, precision,
        ''' scale, unlike the cast-format methods, which take scale before precision.
        ''' </summary>
        Friend Shared Function GetTypeDescriptor(ByVal typeName As String, ByVal maxLength As Long?, ByVal precision As Integer?, ByVal scale As Integer?, ByVal serverType As DbServerType) As DbTypeDescriptor
            Return Instance.GetTypeDescriptor(typeName, maxLength, precision, scale, serverType)
        End Function

        Public Property DatabaseType As DbTypeEx

        Public Property ClientType As DbTypeEx

        ''' <summary>
        ''' Picks the stored type for the provider family and converts it with GetDbType; Case Else
        ''' sends OleDb and any other enum value to OleDbType.
        ''' </summary>
        Public Function GetParameterType(ByVal providerType As DbDataProviderType) As DbType
            Select Case providerType
                Case DbDataProviderType.NET
                    Return NetDbType.GetDbType
                Case DbDataProviderType.Odbc
                    Return OdbcType.GetDbType
                Case Else
                    Return OleDbType.GetDbType
            End Select
        End Function

        ''' <summary>
        ''' Setting NetDbType also overwrites OdbcType and OleDbType, so a descriptor that needs
        ''' different ODBC or OLE DB types must assign them after NetDbType; setting NetDbType later
        ''' discards those overrides.
        ''' </summary>
        Public Property NetDbType As DbTypeEx
            Set(value As DbTypeEx)
                _NetDbType = value
                OdbcType = value
                OleDbType = value
            End Set
            Get
                Return _NetDbType
            End Get
        End Property

        Private _NetDbType As DbTypeEx

        Public Property OdbcType As DbTypeEx

        Public Property OleDbType As DbTypeEx

        Friend NativeDbTypePropertyName As String
        Friend NativeDbType As Integer

        ''' <summary>
        ''' One of SpecialCases, set by the descriptors whose values need handling of their own.
        ''' </summary>
        Friend SpecialCase As Integer

        ''' <summary>
        ''' The values of SpecialCase.
        ''' </summary>
        Friend Enum SpecialCases
            None = 0
            ''' <summary>SQLite date and datetime, which the server stores as text or numbers.</summary>
            [Date] = 1
            ''' <summary>SQL Server geography and geometry, read as well-known text.</summary>
            Geo = 2
            ''' <summary>SQL Server hierarchyid, read as text.</summary>
            HierarchyId = 3
            ''' <summary>PostgreSQL timestamp with time zone.</summary>
            Timestamptz = 4
        End Enum

        ''' <summary>
        ''' A type is selectable under ODBC or OLE DB only if neither SkipSelect nor that provider's
        ''' own skip flag is set; the .NET provider checks SkipSelect alone.
        ''' </summary>
        Friend Function IsSelectable(ByVal providerType As DbDataProviderType) As Boolean
            Select Case providerType
                Case DbDataProviderType.NET
                    Return Not SkipSelect
                Case DbDataProviderType.Odbc
                    Return (Not SkipSelect) AndAlso (Not SkipOdbcSelect)
                Case Else
                    Return (Not SkipSelect) AndAlso (Not SkipOleDbSelect)
            End Select
        End Function

        Protected Property SkipSelect As Boolean

        Protected Property SkipOdbcSelect As Boolean

        Protected Property SkipOleDbSelect As Boolean

        Public Property Orderable As Boolean
        Public Property IsRefCursor As Boolean
        Public Property IsSpecialCase As Boolean

        Public Property ParameterSuffix As String
        ''' <summary>
        ''' These formats are read only through the Get...CastFormat methods; an ODBC or OLE DB
        ''' format left as Nothing triggers the fallback to the .NET format.
        ''' </summary>
        Protected Property UpdateCastFormat As String
        Protected Property SelectCastFormat As String
        Protected Property OdbcUpdateCastFormat As String
        Protected Property OdbcSelectCastFormat As String
        Protected Property OleDbUpdateCastFormat As String
        Protected Property OleDbSelectCastFormat As String
        ''' <summary>
        ''' Overrides can build the format from length, scale and precision; the base ignores them.
        ''' The ODBC and OLE DB getters call this method, so an override also reaches those
        ''' providers through their fallback.
        ''' </summary>
        Protected Overridable Function GetNetUpdateCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Return UpdateCastFormat
        End Function
        ''' <summary>
        ''' An explicit OdbcUpdateCastFormat wins; otherwise the .NET format is reused only when
        ''' OdbcType equals NetDbType.
        ''' </summary>
        Protected Overridable Function GetOdbcUpdateCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Dim fmt As String = OdbcUpdateCastFormat
            If (fmt Is Nothing) Then
                ' Example: if OdbcType was changed away from NetDbType and no ODBC format is set,
                ' the result is Nothing even when UpdateCastFormat is set, because the .NET cast
                ' belongs to a different type.
                If (OdbcType <> NetDbType) Then Return Nothing
                fmt = GetNetUpdateCastFormat(maxLength, scale, precision)
            End If
            Return fmt
        End Function
        Protected Overridable Function GetOleDbUpdateCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Dim fmt As String = OleDbUpdateCastFormat
            If (fmt Is Nothing) Then
                ' Same rule as for ODBC: an OleDbType that differs from NetDbType blocks reuse of
                ' the .NET format.
                If (OleDbType <> NetDbType) Then Return Nothing
                fmt = GetNetUpdateCastFormat(maxLength, scale, precision)
            End If
            Return fmt
        End Function
        Protected Overridable Function GetNetSelectCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Return SelectCastFormat
        End Function
        ''' <summary>
        ''' Select casts use the same fallback rule as update casts, going through
        ''' GetNetSelectCastFormat so overrides of it reach ODBC too.
        ''' </summary>
        Protected Overridable Function GetOdbcSelectCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Dim fmt As String = OdbcSelectCastFormat
            If (fmt Is Nothing) Then
                If (OdbcType <> NetDbType) Then Return Nothing
                fmt = GetNetSelectCastFormat(maxLength, scale, precision)
            End If
            Return fmt
        End Function
        Protected Overridable Function GetOleDbSelectCastFormat(ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Dim fmt As String = OleDbSelectCastFormat
            If (fmt Is Nothing) Then
                If (OleDbType <> NetDbType) Then Return Nothing
                fmt = GetNetSelectCastFormat(maxLength, scale, precision)
            End If
            Return fmt
        End Function
        ''' <summary>
        ''' Dispatches to the overridable getter for the provider; Case Else routes OleDb and any
        ''' other value to the OLE DB getter. A Nothing result comes from an unset format or a
        ''' blocked fallback.
        ''' </summary>
        Friend Function GetUpdateCastFormat(ByVal providerType As DbDataProviderType, ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Select Case providerType
                Case DbDataProviderType.NET
                    Return GetNetUpdateCastFormat(maxLength, scale, precision)
                Case DbDataProviderType.Odbc
                    Return GetOdbcUpdateCastFormat(maxLength, scale, precision)
                Case Else
                    Return GetOleDbUpdateCastFormat(maxLength, scale, precision)
            End Select
        End Function
        Friend Function GetSelectCastFormat(ByVal providerType As DbDataProviderType, ByVal maxLength As Long?, ByVal scale As Integer?, ByVal precision As Integer?) As String
            Select Case providerType
                Case DbDataProviderType.NET
                    Return GetNetSelectCastFormat(maxLength, scale, precision)
                Case DbDataProviderType.Odbc
                    Return GetOdbcSelectCastFormat(maxLength, scale, precision)
                Case Else
                    Return GetOleDbSelectCastFormat(maxLength, scale, precision)
            End Select
        End Function

        ''' <summary>
        ''' OdbcReadOnly affects only ODBC; OLE DB and .NET depend on ReadOnly alone.
        ''' </summary>
        Friend Function IsUpdatable(ByVal providerType As DbDataProviderType) As Boolean
            Select Case providerType
                Case DbDataProviderType.NET
                    Return Not [ReadOnly]
                Case DbDataProviderType.Odbc
                    Return (Not [ReadOnly]) AndAlso (Not OdbcReadOnly)
                Case Else
                    Return Not [ReadOnly]
            End Select
        End Function

        Public Property [ReadOnly] As Boolean
        Public Property OdbcReadOnly As Boolean

        ''' <summary>
        ''' The base descriptor returns Nothing; overriding classes can return a more specific
        ''' descriptor chosen from length, precision and scale.
        ''' </summary>
        Friend Overridable Function GetSubclass(ByVal maxLength As Long?, ByVal precision As Integer?, ByVal scale As Integer?) As DbTypeDescriptor
            Return Nothing
        End Function

        ''' <summary>
        ''' All five type properties start equal to dbType and Orderable starts True; the Boolean
        ''' flags and cast formats keep their defaults of False and Nothing.
        ''' </summary>
        Public Sub New(ByVal dbType As DbTypeEx)
            DatabaseType = dbType
            NetDbType = dbType
            OdbcType = dbType
            OleDbType = dbType
            ClientType = dbType
            Orderable = True
        End Sub

        ''' <summary>
        ''' Matches on the simple class name, not the namespace or inheritance, so only a class
        ''' named exactly OdbcCommand or OleDbCommand is recognised; a Nothing command and every
        ''' other class count as .NET.
        ''' </summary>
        Public Shared Function GetProviderType(ByVal command As DbCommand) As DbDataProviderType
            If (command Is Nothing) Then Return DbDataProviderType.NET
            Select Case command.GetType.Name
                Case "OdbcCommand"
                    Return DbDataProviderType.Odbc
                Case "OleDbCommand"
                    Return DbDataProviderType.OleDb
                Case Else
                    Return DbDataProviderType.NET
            End Select
        End Function

        ''' <summary>
        ''' Uses the same name-based rule for readers: OdbcDataReader and OleDbDataReader are
        ''' recognised, and Nothing or any other class counts as .NET.
        ''' </summary>
        Public Shared Function GetProviderType(ByVal reader As DbDataReader) As DbDataProviderType
            If (reader Is Nothing) Then Return DbDataProviderType.NET
            Select Case reader.GetType.Name
                Case "OdbcDataReader"
                    Return DbDataProviderType.Odbc
                Case "OleDbDataReader"
                    Return DbDataProviderType.OleDb
                Case Else
                    Return DbDataProviderType.NET
            End Select
        End Function

        ''' <summary>
        ''' Returns the enum name of DatabaseType, regardless of the provider-specific types.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DatabaseType.ToString()
        End Function

    End Class
End Namespace
