Namespace DbCore

    ''' <summary>
    ''' Maps the type names that catalogs and callers give to objects onto DbObjectTypeKind.
    ''' </summary>
    Friend NotInheritable Class DbObjectTypes

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gives the kind of a type name, ignoring case and outer spaces. Nothing or an empty name
        ''' gives Unknown. The names of DbObjectTypeKindExtensions.Name map back to their kind;
        ''' catalog spellings such as "BASE TABLE", "SYSTEM VIEW" and DB2's "FUNCTION_SCALAR" and
        ''' "FUNCTION_TABLE" map to Table, View and Function.
        ''' </summary>
        Friend Shared Function GetTypeKind(typeName As String) As DbObjectTypeKind
            If String.IsNullOrEmpty(typeName) Then Return DbObjectTypeKind.Unknown
            Dim name As String = typeName.Trim

            ' Exact kind names come first, so "FunctionImport" is not taken for a function by the
            ' prefix rule below. Digits and commas are refused, as Enum.TryParse would accept a
            ' number or a list of names.
            Dim kind As DbObjectTypeKind
            If name.Length > 0 AndAlso Char.IsLetter(name(0)) AndAlso name.IndexOf(","c) < 0 AndAlso
               [Enum].TryParse(name.Replace(" ", ""), True, kind) Then
                Return kind
            End If

            If name.StartsWith("FUNCTION", StringComparison.OrdinalIgnoreCase) OrElse
               name.EndsWith("FUNCTION", StringComparison.OrdinalIgnoreCase) Then
                Return DbObjectTypeKind.Function
            End If
            If name.EndsWith("PROCEDURE", StringComparison.OrdinalIgnoreCase) Then
                Return DbObjectTypeKind.Procedure
            End If
            If name.EndsWith("VIEW", StringComparison.OrdinalIgnoreCase) Then
                Return DbObjectTypeKind.View
            End If
            If name.EndsWith("TABLE", StringComparison.OrdinalIgnoreCase) Then
                Return DbObjectTypeKind.Table
            End If
            Return DbObjectTypeKind.Unknown
        End Function

        ''' <summary>
        ''' A database view takes INSERT, UPDATE and DELETE where its server allows them, so every
        ''' view type name counts; the server itself refuses a change it cannot make.
        ''' </summary>
        Friend Shared Function IsDbUpdatableView(typeName As String) As Boolean
            Return GetTypeKind(typeName) = DbObjectTypeKind.View
        End Function

    End Class

    ''' <summary>
    ''' A class rather than a module: a module's Name would be promoted into the namespace and be
    ''' captured by "For Each name" loops in the files that import it.
    ''' </summary>
    Friend NotInheritable Class DbObjectTypeKindExtensions

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gives the type name of a kind: Nothing for Unknown, the enum name for the OData kinds
        ''' (whose names keep their casing) and the upper-case enum name for the others, such as
        ''' "TABLE" and "PROCEDURE". DbObjectTypes.GetTypeKind maps each name back to its kind.
        ''' </summary>
        Friend Shared Function Name(value As DbObjectTypeKind) As String
            Select Case value
                Case DbObjectTypeKind.Unknown
                    Return Nothing
                Case DbObjectTypeKind.EntitySet, DbObjectTypeKind.FunctionImport, DbObjectTypeKind.ActionImport
                    Return value.ToString
                Case Else
                    Return value.ToString.ToUpperInvariant
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Extension methods on DbObjectTypeKind.
    ''' </summary>
    Friend Module DbObjectTypeKindMethods

        ''' <summary>
        ''' Gets whether the kind is a table or a view, as DbObjectType.IsTableOrView does.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function IsTableOrView(value As DbObjectTypeKind) As Boolean
            Return value = DbObjectTypeKind.Table OrElse value = DbObjectTypeKind.View
        End Function

    End Module

End Namespace
