Namespace Global.Galtario.Helpers

''' <summary>
''' Placed on a member of a mode enum: how many command-line parameters the mode accepts,
''' counted as CommandLine counts them (the mode is one of them).
''' <see cref="CommandLine.MinParameterCount"/> and <see cref="CommandLine.MaxParameterCount"/>
''' read it for the current mode.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
Friend NotInheritable Class ParameterCountAttribute
    Inherits Attribute

    ''' <summary>
    ''' Used as <c>&lt;ParameterCount(min, max)&gt;</c>.
    ''' </summary>
    Public Sub New(minCount As Integer, maxCount As Integer)
        Me.MinCount = minCount
        Me.MaxCount = maxCount
    End Sub

    ''' <summary>The fewest parameters the mode accepts.</summary>
    Friend ReadOnly Property MinCount As Integer

    ''' <summary>The most parameters the mode accepts; 0 sets no limit.</summary>
    Friend ReadOnly Property MaxCount As Integer

End Class

End Namespace
