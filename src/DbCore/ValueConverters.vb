Namespace DbCore
  ''' <summary>
  ''' Base of the converter sets. Every To* method here returns its input unchanged; subclasses
  ''' override the ones they handle.
  ''' </summary>
  Friend MustInherit Class ValueConverters
    ''' <summary>
    ''' Only subclasses can construct this. Instance field initializers run during construction, so
    ''' each instance gets its own ConvertFunctions table, with delegates bound to that instance.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Returned for Nothing input by subclass overrides. It stays Nothing unless a constructor sets
    ''' it.
    ''' </summary>
    Protected Null As Object

    ''' <summary>
    ''' Indexed by the integer value of DbTypeEx: entry i serves member i, so adding or reordering a
    ''' member needs the same change here. Several members share one function. AddressOf binds to
    ''' this instance through the overridable methods, so the table calls subclass overrides.
    ''' </summary>
    Private ReadOnly ConvertFunctions As Func(Of Object, Object)() = {
      New Func(Of Object, Object)(AddressOf ToUntyped),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToBinary),
      New Func(Of Object, Object)(AddressOf ToBitArray),
      New Func(Of Object, Object)(AddressOf ToBoolean),
      New Func(Of Object, Object)(AddressOf ToByte),
      New Func(Of Object, Object)(AddressOf ToCurrency),
      New Func(Of Object, Object)(AddressOf ToDate),
      New Func(Of Object, Object)(AddressOf ToDateTime),
      New Func(Of Object, Object)(AddressOf ToDateTime),
      New Func(Of Object, Object)(AddressOf ToDateTimeOffset),
      New Func(Of Object, Object)(AddressOf ToDecimal),
      New Func(Of Object, Object)(AddressOf ToDouble),
      New Func(Of Object, Object)(AddressOf ToDuration),
      New Func(Of Object, Object)(AddressOf ToGuid),
      New Func(Of Object, Object)(AddressOf ToBinary),
      New Func(Of Object, Object)(AddressOf ToInt16),
      New Func(Of Object, Object)(AddressOf ToInt32),
      New Func(Of Object, Object)(AddressOf ToInt64),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToObject),
      New Func(Of Object, Object)(AddressOf ToNotSupported),
      New Func(Of Object, Object)(AddressOf ToSByte),
      New Func(Of Object, Object)(AddressOf ToSingle),
      New Func(Of Object, Object)(AddressOf ToBinary),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToTimeOfDay),
      New Func(Of Object, Object)(AddressOf ToUInt16),
      New Func(Of Object, Object)(AddressOf ToUInt32),
      New Func(Of Object, Object)(AddressOf ToUInt64),
      New Func(Of Object, Object)(AddressOf ToVarNumeric),
      New Func(Of Object, Object)(AddressOf ToStringValue),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeography),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToGeometry),
      New Func(Of Object, Object)(AddressOf ToNotSupported)
    }
    ''' <summary>
    ''' A value outside the table's 51 entries throws IndexOutOfRangeException.
    ''' </summary>
    Friend Overridable Function GetConverter(type As DbTypeEx) As Func(Of Object, Object)
      ' CInt turns the enum into its integer index, so negative values throw as well. For example,
      ' 0 selects ToUntyped, 22 and 50 both select ToNotSupported, and 34 through 41 all select
      ' ToGeography. The returned delegate stays bound to this instance, so later calls to it use
      ' this object's overrides.
      Return ConvertFunctions(CInt(type))
    End Function
    ''' <summary>
    ''' Maps to DbTypeEx first, so all three overloads use the same table.
    ''' </summary>
    Friend Overridable Function GetConverter(type As DbType) As Func(Of Object, Object)
      ' The DbType is first turned into a DbTypeEx by GetDbTypeEx, and that result must still fall
      ' inside the table's range.
      Dim typeEx = type.GetDbTypeEx
      ' This calls the overridable DbTypeEx overload, so a subclass that overrides only that
      ' overload also changes what this one returns.
      Return GetConverter(typeEx)
    End Function
    Friend Overridable Function GetConverter(type As Type) As Func(Of Object, Object)
      ' This takes the same path as the DbType overload: the Type becomes a DbTypeEx, and the
      ' table lookup then picks the converter.
      Dim typeEx = type.GetDbTypeEx
      ' A subclass can override this overload alone to send particular Types to a different
      ' converter without changing the table.
      Return GetConverter(typeEx)
    End Function

    ''' <summary>
    ''' Routes through ToObject so subclasses decide how an untyped value is handled.
    ''' </summary>
    Friend Overridable Function ToUntyped(value As Object) As Object
      ' ToUntyped fills index 0 and ToObject fills index 21, so overriding only ToObject changes
      ' what both slots return.
      Return ToObject(value)
    End Function

    ''' <summary>
    ''' Indices 3, 16 and 25 all bind here, so one override changes the result for all three
    ''' DbTypeEx members.
    ''' </summary>
    Friend Overridable Function ToBinary(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToBitArray(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToBoolean(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Byte and SByte are not adjacent in the table: ToByte is index 6 and ToSByte is index 23,
    ''' because the table order follows the enum and not the order of these methods.
    ''' </summary>
    Friend Overridable Function ToByte(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToCurrency(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToDate(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Indices 9 and 10 both bind here, so those two members share one conversion.
    ''' </summary>
    Friend Overridable Function ToDateTime(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToDateTimeOffset(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToDecimal(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToDouble(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToDuration(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' ToGuid has its own slot at index 15, next to ToBinary at 16, so swapping those two table
    ''' entries would swap which member gets which conversion.
    ''' </summary>
    Friend Overridable Function ToGuid(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToInt16(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' ToInt16, ToInt32 and ToInt64 sit at indices 17, 18 and 19, in that order.
    ''' </summary>
    Friend Overridable Function ToInt32(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToInt64(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToObject(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToSByte(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToSingle(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Six slots bind here (indices 1, 2, 20, 26, 27 and 33). Only ToGeography and ToGeometry serve
    ''' more slots.
    ''' </summary>
    Friend Overridable Function ToStringValue(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToTimeOfDay(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' ToUInt16, ToUInt32 and ToUInt64 fill indices 29, 30 and 31 in that order, right after
    ''' ToTimeOfDay at index 28.
    ''' </summary>
    Friend Overridable Function ToUInt16(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToUInt32(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToUInt64(value As Object) As Object
      Return value
    End Function

    Friend Overridable Function ToVarNumeric(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Indices 34 through 41, eight consecutive slots, all bind here, so each of those members gets
    ''' the same result.
    ''' </summary>
    Friend Overridable Function ToGeography(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Indices 42 through 49 bind here in the same way, so eight consecutive slots share one
    ''' conversion.
    ''' </summary>
    Friend Overridable Function ToGeometry(value As Object) As Object
      Return value
    End Function

    ''' <summary>
    ''' Unsupported types pass through unchanged unless a subclass overrides this.
    ''' </summary>
    Friend Overridable Function ToNotSupported(value As Object) As Object
      ' Both index 22 and the last slot, index 50, bind here.
      Return value
    End Function

  End Class
End Namespace
