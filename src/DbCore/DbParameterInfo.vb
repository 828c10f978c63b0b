Namespace DbCore.DefaultObjects

    ''' <summary>
    ''' The metadata of a routine parameter. It carries the same members as a column, with
    ''' ParameterMode set from the catalog.
    ''' </summary>
    Friend Class DbParameterInfo
        Inherits DbFieldInfo

    End Class

End Namespace
