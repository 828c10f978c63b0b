Imports Galtario.Data
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel
Imports System.Reflection

Imports Galtario.Helpers

Namespace Global.Galtario.Helpers
''' <summary>
''' Base for a tool's option class. Public read/write properties of the derived type are the
''' options, filled from the command line, settings text or JSON.
''' </summary>
Friend Class CommandLine


    ''' <summary>
    ''' Parameters keep their order. RawOptions keeps every option text without its leading "-" or
    ''' "/", in order and with duplicates.
    ''' </summary>
    Private ReadOnly _Parameters As New List(Of String),
                     _RawOptions As New List(Of String)

    Private ReadOnly KnownOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Holds values that match no property, or that match no member of an enum property.
    ''' </summary>
    Private _UserOptions As New Dictionary(Of String, Object)

    Private Protected Sub ParseCommandLine(args() As String)

        Dim pi As PropertyInfo,
            p() As PropertyInfo

        If args Is Nothing Then Exit Sub ' nothing to parse

        ' collect all options in an unsorted dictionary
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' parse each argument to detect options and parameters
        For i As Integer = 0 To args.Length - 1

            Dim arg As String = args(i)

            ' The first argument (index 0) always counts as a parameter, even when it starts with
            ' "-" or "/". Options are only recognised from index 1 on.
            If i > 0 AndAlso (arg.StartsWith("/"c, StringComparison.Ordinal) OrElse arg.StartsWith("-"c, StringComparison.Ordinal)) Then
                ' recognized option (parameters cannot start with - or /)
                Dim [option] As String = arg.Substring(1)
                ' A lone "-" or "/" is skipped and is not recorded in RawOptions.
                If String.IsNullOrEmpty([option]) Then Continue For

                ' add option to the raw options collection
                Me._RawOptions.Add([option])

                Dim pos = [option].IndexOf("="c)
                ' "-=x" is kept in RawOptions but never reaches a property, so UnknownOptions
                ' reports it.
                If pos = 0 Then
                    Continue For ' not a valid option
                ElseIf pos < 0 Then
                    ' no equal sign, use only the option name
                    options([option]) = Nothing
                Else
                    ' split option into name and value
                    options([option].Substring(0, pos)) = [option].Substring(pos + 1)
                End If

            Else
                ' a parameter
                Me._Parameters.Add(arg)
            End If
        Next

        ' Parameters(0) could be a mode option ( -import, -export etc..)
        ' Is a command line option (Python style)?
        pi = Me.GetType().GetProperty("Mode", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        ' Parameters(1) may name a value of an enum Mode property. On a match, Mode is set and the
        ' parameter is still kept in the list.
        If Me._Parameters.Count >= 2 AndAlso pi IsNot Nothing AndAlso pi.PropertyType.IsEnum Then
            Try
                ' Dots and dashes are removed and "+" becomes "plus", so "to-json" is parsed as
                ' "tojson". The match is case-insensitive.
                Dim s As String = Me._Parameters(1).Replace(".", "").Replace("-", "").Replace("+", "plus")
                ' Commas would let Enum.Parse combine several flag values, so values with
                ' separators are never tried. A value that matches no member leaves Mode
                ' unchanged.
                If s.Length > 0 AndAlso s.IndexOfAny(New Char() {" "c, ","c, ";"c}) < 0 Then
                    pi.SetValue(Me, [Enum].Parse(pi.PropertyType, s, True), Nothing)
                End If
            Catch ex As ArgumentException
                ' not a valid enumeration value. OK, ignore it
            End Try
        End If

        ' collect all property names (includes the object name)
        p = Me.GetType().GetProperties()

        ' known options come directly from object properties.
        For Each x In p
            ' Only public properties of the runtime type become known options.
            KnownOptions.Add(x.Name)
            Dim [option] As String = Nothing
            ' The lookup ignores case. When an option is given more than once, the last value wins
            ' for scalar properties.
            If options.TryGetValue(x.Name, [option]) Then
                If x.PropertyType Is GetType(IList(Of String)) Then
                    ' List properties take every "name=value" occurrence from RawOptions, appended
                    ' to the existing list. A bare "-name" adds nothing.
                    Me.GetOptionValues(x.Name, DirectCast(x.GetValue(Me), IList(Of String)))
                Else
                    ' A bare switch passes Nothing: booleans become True, numbers stay unchanged,
                    ' strings become Nothing.
                    Me.SetOptionValue(x, [option])
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Set the value of a specific option
    ''' </summary>
    ''' <param name="p">The PropertyInfo descriptor of an object property</param>
    ''' <param name="s">The option value, as read from the command line</param>
    ''' <remarks>Any option value can be specified as an array</remarks>
    Friend Sub SetOptionValue(p As PropertyInfo, s As String)

        ' Needs a public getter and a public setter. GetGetMethod and GetSetMethod without
        ' arguments return only public accessors.
        If p Is Nothing OrElse p.GetGetMethod() Is Nothing OrElse p.GetSetMethod() Is Nothing Then Exit Sub ' not a propery or not R/W

        If p.PropertyType Is GetType(String) Then
            p.SetValue(Me, s, Nothing)

        ElseIf p.PropertyType Is GetType([Boolean]) OrElse p.PropertyType Is GetType(Nullable(Of [Boolean])) Then
            ' Only "False" (any case) and "0" give False. Nothing, "" and "no" all give True,
            ' which is what lets a bare switch turn a flag on.
            Dim b As Boolean = (Not String.Equals(s, "False", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(s, "0", StringComparison.Ordinal))
            p.SetValue(Me, b, Nothing)

        ElseIf p.PropertyType Is GetType([Int32]) OrElse p.PropertyType Is GetType(Nullable(Of [Int32])) Then
            Dim i As Int32
            ' Text that does not parse leaves the property unchanged, with no error.
            If [Int32].TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then p.SetValue(Me, i, Nothing)

        ElseIf p.PropertyType Is GetType([Double]) Then
            Dim d As Double
            ' Invariant culture with NumberStyles.Number: "1,234.5" parses to 1234.5.
            If [Double].TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then p.SetValue(Me, d, Nothing)

        ElseIf p.PropertyType Is GetType(DateTime) Then
            Dim d As DateTime
            If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then p.SetValue(Me, d, Nothing)

        ElseIf p.PropertyType.BaseType Is GetType([Enum]) Then
            ' try to convert the option value to an Enum value
            Try
                ' Case-insensitive. A value that matches no member is kept in UserOptions under
                ' the property name, and the property keeps its old value.
                p.SetValue(Me, [Enum].Parse(p.PropertyType, s, True), Nothing)
            Catch ex As ArgumentException
                ' add the option as user option
                Me.UserOptions(p.Name) = s
            End Try

        ElseIf p.PropertyType Is GetType(IList(Of String)) Then
            Dim l As IList(Of String) = DirectCast(p.GetValue(Me), IList(Of String))
            If l Is Nothing Then
                l = New List(Of String)
                p.SetValue(Me, l)
            End If
            ' Each call appends one value. The list is created first if the property holds
            ' Nothing.
            l.Add(s)

        End If

    End Sub

    Private Function GetProperty(name As String) As PropertyInfo

        Dim t As Type = Me.GetType()
        Dim p = t.GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
        ' The retry without underscores applies only when the first underscore is not at position
        ' 0: "max_count" finds MaxCount, but "_x" is not retried.
        If p Is Nothing AndAlso name.IndexOf("_"c) > 0 Then
            p = t.GetProperty(name.Replace("_", ""), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
        End If

        Return p

    End Function

    ''' <summary>
    ''' Set the value of a specific option property
    ''' </summary>
    ''' <param name="name">The name of the option</param>
    ''' <param name="value">The object with the option value</param>
    ''' <remarks></remarks>
    Friend Sub SetOptionValue(name As String, value As Object)

        ' GetType(String) is the default (PropertyType comes from the runtime type of value!)
        Dim p = GetProperty(name)
        ' A name that matches no property is dropped without notice. SetSafeOptionValue keeps it
        ' in UserOptions instead.
        Me.SetOptionValue(p, value)

    End Sub

    ''' <summary>
    ''' Set the value of a specific option property, or add it to the UserOptions collection
    ''' </summary>
    ''' <param name="name">The name of the option</param>
    ''' <param name="value">The object with the option value</param>
    ''' <remarks></remarks>
    Friend Sub SetSafeOptionValue(name As String, value As Object)

        ' GetType(String) is the default (PropertyType comes from the runtime type of value!)

        Dim p = GetProperty(name)

        If p IsNot Nothing Then
            Me.SetOptionValue(p, value)
        Else
            Me.UserOptions(name) = value
        End If

    End Sub

    ''' <summary>
    ''' Set the value of a specific option. The value is an object, so it can be anything.
    ''' </summary>
    ''' <param name="p">The PropertyInfo of the property</param>
    ''' <param name="value">The object with the option value</param>
    ''' <remarks></remarks>
    Friend Sub SetOptionValue(p As PropertyInfo, value As Object)

        If p Is Nothing Then Exit Sub

        ' Strings go through the typed conversion above. Any other object is assigned as is, so
        ' its runtime type must fit the property exactly.
        Dim s As String = TryCast(value, String)
        If s IsNot Nothing Then
            Me.SetOptionValue(p, s)
            Exit Sub
        End If

        Try
            p.SetValue(Me, value, Nothing)
        Catch ex As ArgumentException
            ' Wraps a type mismatch with the option in "/name=value" form so the message points at
            ' the offending setting.
            Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, "/{0}={1} : {2}", p.Name, value, ex.Message), ex)
        End Try

    End Sub

    ' Set options given by the settings file
    Private Protected Sub SetTextOptions(text As String, names As IList(Of String))

        If String.IsNullOrEmpty(text) Then Exit Sub ' empty settings file?

        ' Splitting on both CR and LF with empty entries removed handles CRLF, LF and blank lines
        ' alike.
        Dim lines() As String = text.Split(
        {Convert.ToChar(13), Convert.ToChar(10)},
        StringSplitOptions.RemoveEmptyEntries)

        For Each s As String In lines

            If Not String.IsNullOrWhiteSpace(s) Then

                s = s.Trim()
                ' Safe to index: blank lines were skipped, and trimming a non-blank line leaves at
                ' least one character.
                If s(0) = "#"c Then Continue For ' commented line

                Dim opt As String

                ' options in the settings file may be preceded by '/'. This is not required
                If s(0) = "/"c Then
                    opt = s.Substring(1)
                Else
                    opt = s
                End If

                Dim pos As Int32 = opt.IndexOf("="c)
                If pos = 0 Then
                    ' incorrectly formatted option. Skip it.
                    Continue For
                End If

                Dim key As String, value As String
                If pos < 0 Then
                    ' no equal sign, use only the option name (a boolean option switch?)
                    key = opt
                    value = Nothing
                Else
                    ' split option into name and value
                    key = opt.Substring(0, pos).Trim()
                    value = opt.Substring(pos + 1).Trim()
                End If

                ' Every key is recorded, including keys that later end up in UserOptions.
                If names IsNot Nothing Then names.Add(key)

                ' check for option values separated by commas. If contains more than 1 value then use List(Of String)
                If value IsNot Nothing AndAlso value.IndexOf(","c) > 0 Then
                    Dim opti As PropertyInfo = Me.GetProperty(key)
                    If opti?.PropertyType Is GetType(IList(Of String)) Then
                        Dim l As IList(Of String) = DirectCast(opti.GetValue(Me), IList(Of String))
                        If l Is Nothing Then
                            l = New List(Of String)
                            opti.SetValue(Me, l)
                        End If
                        For Each item In value.Split(","c)
                            l.Add(item.Trim())
                        Next
                        Continue For
                    End If
                End If

                Me.SetSafeOptionValue(key, value)

            End If

        Next

    End Sub

    ' Set options given by a json config file

    Friend Sub SetJsonOptions(json As Object, names As IList(Of String))
        Me.SetJsonOptions(Nothing, json, names)
    End Sub
    Friend Sub SetJsonOptions(name As String, json As Object, names As IList(Of String))

        Dim jobj As IDictionary(Of String, Object)

        ' JSON objects are flattened: each key is handled as an option name and the parent key is
        ' not kept. Nested objects therefore map by their inner keys.
        jobj = TryCast(json, IDictionary(Of String, Object))
        If jobj IsNot Nothing Then

            ' this is an object, set properties and return
            For Each kv In jobj
                Me.SetJsonOptions(kv.Key, kv.Value, names)
            Next

        Else

            Dim jarray As IList(Of Object) = TryCast(json, IList(Of Object))

            If jarray IsNot Nothing Then

                ' Empty arrays, and arrays with no owning key, set nothing.
                If name IsNot Nothing AndAlso jarray.Count Then

                    ' this is an array (usually, an array of strings)
                    Dim opti As PropertyInfo = Me.GetProperty(name)
                    If opti IsNot Nothing Then

                        ' Array keys are recorded only when they match a property.
                        If names IsNot Nothing Then names.Add(name)

                        If opti.PropertyType Is GetType(IList(Of String)) Then

                            Dim l As IList(Of String) = DirectCast(opti.GetValue(Me), IList(Of String))
                            If l Is Nothing Then
                                l = New List(Of String)
                                opti.SetValue(Me, l)
                            End If

                            For Each item In jarray
                                ' Null elements are added as Nothing.
                                l.Add(item?.ToString())
                            Next

                        Else
                            ' can handle just one value for single valued properties
                            Me.SetOptionValue(opti, jarray(jarray.Count - 1)?.ToString())
                            Exit Sub
                        End If

                    End If

                End If

            ElseIf Not String.IsNullOrEmpty(name) Then

                If names IsNot Nothing Then names.Add(name)
                Me.SetSafeOptionValue(name, json)

            End If

        End If

    End Sub

    Friend Sub PrintParameters()

        For Each s In Me._Parameters
            Console.WriteLine(s)
        Next

        Dim p() As PropertyInfo = Me.GetType().GetProperties()
        For Each pi In p
            ' Only read/write public properties are shown, arrays are skipped, and a getter that
            ' throws is left out.
            If pi.CanRead AndAlso Not pi.PropertyType.IsArray AndAlso pi.GetGetMethod() IsNot Nothing AndAlso pi.GetSetMethod() IsNot Nothing Then
                Try
                    Dim value As Object = pi.GetValue(Me, Nothing)
                    Console.WriteLine("{0}={1}", pi.Name, value)
                Catch ex As Exception
                End Try
            End If
        Next

    End Sub

    Default Friend ReadOnly Property Parameter(index As Int32) As String
        Get
            ' Out-of-range indexes return Nothing rather than throwing.
            If index < 0 OrElse Me._Parameters.Count <= index Then Return Nothing

            Return Me._Parameters(index).Trim()
        End Get
    End Property

    Friend ReadOnly Property FileNameParameter(index As Int32) As String
        Get
            If index < 0 OrElse Me._Parameters.Count <= index Then Return Nothing

            ' Directory part is kept and invalid characters in the file name become "_", while *
            ' and ? wildcards survive.
            Return CommandLine.GetSafeFileMask(Me._Parameters(index).Trim())
        End Get
    End Property

    Friend Sub ShiftParameters()
        If Me._Parameters.Count > 0 Then Me._Parameters.RemoveAt(0)
    End Sub

    Friend Sub UnshiftParameters()
        ' Inserts a Nothing placeholder, so every existing parameter moves up one index.
        Me._Parameters.Insert(0, Nothing)
    End Sub

    Friend ReadOnly Property Count As Int32
        Get
            Return Me._Parameters.Count
        End Get
    End Property

    Private Protected ReadOnly Property Parameters As IList(Of String)
        Get
            Return Me._Parameters
        End Get
    End Property

    Private Protected ReadOnly Property RawOptions As IList(Of String)
        Get
            Return Me._RawOptions
        End Get
    End Property

    Private Function IsKnownOption(name As String) As Boolean

        If String.IsNullOrEmpty(name) Then Return False
        If KnownOptions.Contains(name) Then Return True

        ' For "name=value" only the part before "=" is checked, and a leading "=" never counts as
        ' known.
        If name.IndexOf("="c) <= 0 Then Return False
        If KnownOptions.Contains(name.Substring(0, name.IndexOf("="c))) Then Return True

        Return False

    End Function

    Private Protected Function HasOption(name As Object) As Boolean

        ' backward compatibility
        If TypeOf name Is [Enum] Then
            ' An enum value is matched by its member name, so an enum member named after an option
            ' finds that option.
            Return Me.HasOption([Enum].GetName(name.GetType(), name))
        Else
            Return Me.HasOption(CStr(name))
        End If

    End Function

    Private Protected Function HasOption(name As String) As Boolean

        If String.IsNullOrEmpty(name) Then Return False

        Dim search As String

        For Each s As String In Me.RawOptions
            search = name
            ' Matches "-name" or "-name=...", ignoring case. A longer option such as "-names" does
            ' not match "name".
            If String.Equals(s, search, StringComparison.OrdinalIgnoreCase) Then Return True
            search &= "="
            If s.StartsWith(search, StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False

    End Function

    Private Protected Function GetOptionValue(name As String, ByRef value As String) As Boolean

        If String.IsNullOrEmpty(name) Then Return False

        ' Only "name=" forms match, and the first one wins. This differs from ParseCommandLine,
        ' where the last value wins. A bare switch returns False and leaves value untouched.
        Dim search As String = name & "="

        For Each s As String In Me.RawOptions
            If s.StartsWith(search, StringComparison.OrdinalIgnoreCase) Then
                ' "name=" with nothing after it returns True with value Nothing.
                If s.Length = name.Length + 1 Then
                    value = Nothing
                Else
                    value = s.Substring(name.Length + 1)
                End If
                Return True
            End If
        Next

        Return False

    End Function

    Private Protected Function GetOptionValues(name As String, values As IList(Of String)) As Boolean

        If String.IsNullOrEmpty(name) Then Return False

        Dim search As String = name & "="

        For Each s As String In Me.RawOptions
            If s.StartsWith(search, StringComparison.OrdinalIgnoreCase) Then
                If s.Length = name.Length + 1 Then
                    values.Add(Nothing)
                Else
                    values.Add(s.Substring(name.Length + 1))
                End If
            End If
        Next

        ' Items already in the list before the call also make this True.
        Return (values.Count > 0)

    End Function

    Friend ReadOnly Property UnknownOptions As IList(Of String)
        Get

            ' Built fresh on every read. KnownOptions is filled only by ParseCommandLine.
            Dim l As New List(Of String)
            For Each s In Me.RawOptions
                If Not Me.IsKnownOption(s) Then
                    l.Add(s)
                End If
            Next

            Return l
        End Get
    End Property

    Friend ReadOnly Property UserOptions As Dictionary(Of String, Object)
        Get
            Return Me._UserOptions
        End Get
    End Property

    Private Function GetParamCountAttribute() As ParameterCountAttribute

        ' 1. Check if this is a command line option (Python style)?
        Dim pi As PropertyInfo = Me.GetType().GetProperty("Mode", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If pi IsNot Nothing AndAlso pi.PropertyType.IsEnum Then
            Try
                ' The Mode value's name picks the enum member whose attribute is read. A value
                ' with no single member name finds no attribute, and the counts fall back to 0.
                Dim mi() As MemberInfo = pi.PropertyType.GetMember(pi.GetValue(Me, Array.Empty(Of [Object])()).ToString())
                If mi IsNot Nothing AndAlso mi.Length > 0 Then
                    ' Get parameter attributes from the provided tag
                    Return TryCast(Attribute.GetCustomAttribute(mi(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
                End If
            Catch ex As ArgumentException
            End Try
        End If

        Return Nothing

    End Function

    Private Shared Function GetParamCountAttribute(mode As Object) As ParameterCountAttribute

        If mode IsNot Nothing Then
            Dim mi() As MemberInfo = mode.GetType().GetMember(mode.ToString())
            If mi IsNot Nothing AndAlso mi.Length > 0 Then
                ' Get parameter attributes from the provided tag
                Return TryCast(Attribute.GetCustomAttribute(mi(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
            End If
        End If

        Return Nothing

    End Function

    Friend Function MinParameterCount() As Int32

        Dim pca As ParameterCountAttribute = Me.GetParamCountAttribute()
        If pca IsNot Nothing Then Return pca.MinCount

        Return 0    ' implicit minimum

    End Function

    Friend Function MaxParameterCount() As Int32

        Dim pca As ParameterCountAttribute = Me.GetParamCountAttribute()
        If pca IsNot Nothing Then Return pca.MaxCount

        Return 0    ' implicit maximum

    End Function

    Friend Shared Sub DeleteLogFile(fileName As String)
        ' Every failure, including a missing or locked file, is ignored.
        On Error Resume Next
        ' The log file path is relative to the executing assembly's folder, not the current
        ' directory.
        Dim binDir As String = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        Dim logFn As String = Path.Combine(binDir, fileName)
        If File.Exists(logFn) Then File.Delete(logFn)
    End Sub

    Friend Shared Function FileExists(fileName As String) As Boolean

        If String.IsNullOrEmpty(fileName) Then Return False
        ' Illegal path characters give False instead of an exception.
        If fileName.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then Return False

        Return File.Exists(fileName)

    End Function

    Friend Shared Function GetSafeFileMask(fileName As String) As String

        If String.IsNullOrEmpty(fileName) Then Return fileName

        ' Path is normalized
        Dim dir As String = Path.GetDirectoryName(fileName)
        If Not String.IsNullOrEmpty(dir) Then
            ' Skips the separator after the directory, except when the directory already ends in
            ' "\" (for example "C:\").
            fileName = fileName.Substring(dir.Length + If(dir.EndsWith("\", StringComparison.Ordinal), 0, 1))
        End If

        ' Invalid characters other than * and ? are changed to _
        Dim invalidChars() As Char = Path.GetInvalidFileNameChars()
        For Each c As Char In invalidChars
            Select Case c
                Case "*"c, "?"c
                Case Else
                    fileName = fileName.Replace(c, "_"c)
            End Select
        Next

        ' With no directory part, Path.Combine returns just the cleaned file name.
        Return Path.Combine(dir, fileName)

    End Function

    Friend Shared Function GetOutputFileName(inputFileName As String, outputFileName As String) As String

        If String.IsNullOrEmpty(outputFileName) Then Return outputFileName

        If String.IsNullOrEmpty(inputFileName) Then
            ' illegal in this case
            Return outputFileName
        End If

        ' Protect curly brackets from being processed by String.Format
        outputFileName = outputFileName.Replace("{", "{{").Replace("}", "}}")

        ' The single star wildcard is replaced by the file base name or the extension depending on its pos in the file mask
        If outputFileName.IndexOf("*"c) >= 0 Then
            If outputFileName.IndexOf("*"c) = outputFileName.LastIndexOf("*"c) Then
                ' With a single star, a mask without an extension becomes base name plus
                ' extension, so "out\*" with "data.txt" gives "out\data.txt". The result no longer
                ' contains a star, so the two lines below do nothing to it.
                If Path.GetExtension(outputFileName) = "" Then outputFileName = outputFileName.Replace("*", "{0}.{1}")
                ' A mask ending in ".*" keeps the input extension: "copy.*" with "data.txt" gives
                ' "copy.txt". Any other single star stands for the base name: "*.bak" gives
                ' "data.bak".
                If Path.GetExtension(outputFileName) = ".*" Then outputFileName = outputFileName.Replace("*", "{1}")
                outputFileName = outputFileName.Replace("*", "{0}")
            Else
                ' Two stars: "{0}" goes in right after the first star, which is then removed, and
                ' the remaining stars become "{1}". Both steps use the index from before the
                ' insert, which still points at the star because the insert lands after it.
                ' Example: "*_*.log" becomes "{0}_{1}.log".
                outputFileName = outputFileName.Insert(outputFileName.IndexOf("*"c) + 1, "{0}").Remove(outputFileName.IndexOf("*"c), 1).Replace("*", "{1}")
            End If
        End If

        Dim baseName As String = Path.GetFileNameWithoutExtension(inputFileName), extension As String = Path.GetExtension(inputFileName)

        ' The extension loses its leading dot because the mask already supplies one. With no input
        ' extension, the ".{1}" is dropped so no trailing dot is left: "README" with mask "*"
        ' gives "README".
        If Not String.IsNullOrEmpty(extension) Then
            extension = extension.Substring(1)
        ElseIf outputFileName.EndsWith(".{1}", StringComparison.Ordinal) Then
            ' source file has no extension
            outputFileName = outputFileName.Replace(".{1}", "")
        End If

        ' Argument {0} is the base name and {1} the extension without its dot. Braces from the
        ' mask were doubled above, so they come out as single literal braces.
        Return String.Format(CultureInfo.InvariantCulture, outputFileName, baseName, extension, DateTime.Now).Replace("{{", "{").Replace("}}", "}")

    End Function

    Friend Shared Function FindHelpFile(path As String, baseFileName As String, cultureInfo As CultureInfo) As String

        Dim fn As String, suffix As String, order As New List(Of String)

        ' A missing culture falls back to English.
        If cultureInfo Is Nothing Then cultureInfo = New CultureInfo("en-US")
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then
            order.AddRange({"-" & cultureInfo.TwoLetterISOLanguageName, "_" & cultureInfo.TwoLetterISOLanguageName})
        End If
        ' Search order for "de": base-de, base_de, base-en, base_en, then plain base. The whole
        ' order is tried in path\help first, then in path.
        order.AddRange({"-en", "_en", ""})

        For Each s As String In {path & "\help", path}
            For Each suffix In order
                fn = s & "\" & baseFileName & suffix & ".chm"
                If File.Exists(fn) Then Return fn
            Next
        Next

        Return Nothing  ' not found

    End Function

    Friend Shared Sub StartProcess(fileName As String, arguments As String)

        Dim psi As New System.Diagnostics.ProcessStartInfo() With {
            .UseShellExecute = True, 'use operating system shell
            .WorkingDirectory = Environment.CurrentDirectory,
            .FileName = fileName,
            .Arguments = arguments
            }

        Try
            ' With the shell, documents open in their associated program. Start failures are
            ' ignored.
            Process.Start(psi)
        Catch ex As Exception

        End Try

    End Sub

    Friend Shared Function ReadAllConsoleText() As String
        ' consolidate all input lines to a string
        Dim sb As New StringBuilder
        ' Reads standard input until end of stream, so an interactive console waits for
        ' end-of-input. AppendLine ends every line, including the last, with Environment.NewLine.
        Dim s As String = Console.ReadLine()
        While s IsNot Nothing
            sb.AppendLine(s)
            s = Console.ReadLine()
        End While
        Return sb.ToString()
    End Function

    Friend Shared Function ReadAllConsoleAllLines() As String()
        ' collect all input lines to an array
        Dim l As New List(Of String)
        Dim s As String = Console.ReadLine()
        While s IsNot Nothing
            l.Add(s)
            s = Console.ReadLine()
        End While
        Return l.ToArray()
    End Function

    Friend Shared Function ReadAllText(fileName As String, fileEncoding As Encoding) As String

        ' An empty file name means standard input, and fileEncoding is then ignored.
        If String.IsNullOrEmpty(fileName) Then Return ReadAllConsoleText()

        ' gz file must be treated separately
        If String.Equals(Path.GetExtension(fileName), ".gz", StringComparison.OrdinalIgnoreCase) Then

            ' a gzip file

            Using tsrc As IO.Stream = File.OpenRead(fileName)
                ' Gzip is chosen by the ".gz" extension alone. The StreamReader lets a byte order
                ' mark override the given encoding.
                Using zip As New IO.Compression.GZipStream(tsrc, IO.Compression.CompressionMode.Decompress)
                    If fileEncoding Is Nothing Then '  If fileEncoding is empty, let next reader detect encoding
                        Using sr As New IO.StreamReader(zip, True)
                            Return sr.ReadToEnd()
                        End Using
                    Else
                        Using sr As New IO.StreamReader(zip, fileEncoding, True)
                            Return sr.ReadToEnd()
                        End Using
                    End If
                End Using
            End Using

        End If

        If fileEncoding Is Nothing Then

            fileEncoding = CommandLine.DetectFileEncoding(fileName, Encoding.Default)

        End If

        ' File.ReadAllText also follows a byte order mark when one is present.
        Return File.ReadAllText(fileName, fileEncoding)

    End Function

    Friend Shared Function ReadAllLines(fileName As String, fileEncoding As Encoding) As IList(Of String)

        If String.IsNullOrEmpty(fileName) Then Return CommandLine.ReadAllConsoleAllLines()

        If String.Equals(Path.GetExtension(fileName), ".gz", StringComparison.OrdinalIgnoreCase) Then

            ' a gzip file

            Dim l As New List(Of String)

            Using fsrc As IO.Stream = File.OpenRead(fileName)
                Using zip As New IO.Compression.GZipStream(fsrc, IO.Compression.CompressionMode.Decompress)
                    If fileEncoding Is Nothing Then '  If fileEncoding is empty, let next reader detect encoding
                        Using sr As New IO.StreamReader(zip, True)
                            ' Reading until EndOfStream means a final line break does not add an
                            ' empty last line.
                            Do Until sr.EndOfStream
                                l.Add(sr.ReadLine())
                            Loop
                        End Using
                    Else
                        Using sr As New IO.StreamReader(zip, fileEncoding, True)
                            Do Until sr.EndOfStream
                                l.Add(sr.ReadLine())
                            Loop
                        End Using
                    End If
                End Using
            End Using

            Return l

        End If

        ' It it is a regular file. If we lost encoding, take it from file
        ' If it is not possible to find encoding, Encoding.Default (UTF-8 on .NET) is the fallback

        If fileEncoding Is Nothing Then

            fileEncoding = CommandLine.DetectFileEncoding(fileName, Encoding.Default)

        End If

        Return File.ReadAllLines(fileName, fileEncoding)

    End Function

    Friend Shared Sub SetRoundedFileTime(fileName As String)

        If String.IsNullOrEmpty(fileName) Then Exit Sub

        ' make sure time is rounded to seconds (XML serialization writes sub-seconds too)
        Dim fileTime As Date = DateTime.Now
        ' Drops the sub-second ticks: 12:00:05.7 becomes 12:00:05.0 (TicksPerSecond is
        ' 10,000,000).
        fileTime = fileTime.AddTicks(-(fileTime.Ticks Mod TimeSpan.TicksPerSecond))
        File.SetLastWriteTime(fileName, fileTime)

    End Sub

    Friend Shared Sub WriteAllText(fileName As String, text As String, outputEncoding As Encoding)

        If String.IsNullOrEmpty(fileName) Then

            ' fileName could be an empty string (pattern to stdout)
            WriteAllTextToConsole(text, outputEncoding)

        Else

            ' If we lost encoding, take it from file
            ' If it is not possible to find encoding, a ANSI file will be created

            If outputEncoding Is Nothing Then
                File.WriteAllText(fileName, text)
                ' The write time is stamped after the write, so it is the rounded current time.
                CommandLine.SetRoundedFileTime(fileName)
            Else
                File.WriteAllText(fileName, text, outputEncoding)
                CommandLine.SetRoundedFileTime(fileName)
            End If

        End If

    End Sub

    Friend Shared Sub AppendAllText(fileName As String, text As String, outputEncoding As Encoding)

        If String.IsNullOrEmpty(fileName) Then

            ' fileName could be an empty string (pattern to stdout)
            WriteAllTextToConsole(text, outputEncoding)

        Else

            ' If we lost encoding, take it from file
            ' If it is not possible to find encoding, a ANSI file will be created

            If outputEncoding Is Nothing Then
                File.AppendAllText(fileName, text)
                ' Appending also resets the last-write time of the whole file.
                CommandLine.SetRoundedFileTime(fileName)
            Else
                File.AppendAllText(fileName, text, outputEncoding)
                CommandLine.SetRoundedFileTime(fileName)
            End If

        End If

    End Sub

    Friend Shared Sub WriteAllTextToConsole(text As String, outputEncoding As Encoding)

        ' Only the code page is compared. A matching code page writes directly without touching
        ' the console.
        If outputEncoding Is Nothing OrElse Console.OutputEncoding.CodePage = outputEncoding.CodePage Then

            Console.Write(text)

        Else

            ' Change console output encoding temporarily and write file to it
            Dim prevo As Encoding

            prevo = Console.OutputEncoding
            Console.OutputEncoding = outputEncoding
            Try
                Console.Write(text)
            Finally
                ' Restored in Finally so a failing write does not leave the console encoding
                ' changed.
                Console.OutputEncoding = prevo
            End Try

        End If

    End Sub

    Friend Shared Function DetectFileEncoding(fileName As String, defaultEncoding As Encoding) As Encoding

        Dim length As Int32, value() As Byte

        ' A missing file gives the default encoding instead of throwing.
        If Not File.Exists(fileName) Then Return defaultEncoding

        ' This code implements the priority chain described in:
        ' http://www.w3.org/International/questions/qa-byte-order-mark
        ' Precedence Binary Check
        '    1. EF BB BF      UTF-8
        '    2. 00 00 FE FF   UTF-32, big-endian
        '    3. FF FE 00 00   UTF-32, little-endian
        '    4. FE FF         UTF-16, big-endian
        '    5. FF FE         UTF-16, little-endian

        Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try

            ' Reads at most the first 1000 bytes. The Int64 length is clamped before CInt so large
            ' files cannot overflow.
            length = If(fs.Length > 1000, 1000, CInt(fs.Length))

            ' The checks below read up to value(3), so files shorter than 4 bytes get the default
            ' encoding.
            If length < 4 Then
                ' even an empty file has a BOM
                Return defaultEncoding
            End If

            ' Non-seekable streams (such as pipes) get the default encoding.
            If Not fs.CanSeek Then
                ' we're reading a chain file, so do not read file tail
                Return defaultEncoding
            End If

            ReDim value(length - 1)
            fs.Read(value, 0, length)

        Finally
            ' The stream is closed before the bytes are inspected, on every path.
            fs.Close()
        End Try

        If value(0) = &HEF AndAlso value(1) = &HBB AndAlso value(2) = &HBF Then
            Return Encoding.UTF8
        ElseIf value(0) = 0 AndAlso value(1) = 0 AndAlso value(2) = &HFE AndAlso value(3) = &HFF Then
            Return New UTF32Encoding(True, True)
        ElseIf value(0) = &HFF AndAlso value(1) = &HFE AndAlso value(2) = 0 AndAlso value(3) = 0 Then
            Return Encoding.UTF32
        ElseIf value(0) = &HFF AndAlso value(1) = &HFE Then
            Return Encoding.Unicode
        ElseIf value(0) = &HFE AndAlso value(1) = &HFF Then
            Return Encoding.BigEndianUnicode
        Else
            ' Without a byte order mark, the sample is decoded as UTF-8 only to look for an XML or
            ' HTML encoding declaration.
            Return CommandLine.DetectTextEncoding(Encoding.UTF8.GetString(value, 0, length), defaultEncoding)
        End If

    End Function

    Private Shared Function DetectTextEncoding(text As String, defaultEncoding As Encoding) As Encoding

        If String.IsNullOrEmpty(text) Then Return defaultEncoding

        ' probably text is an xml file with no BOM
        For i As Int32 = 0 To text.Length - 1
            If text(i) = "<"c Then Exit For
            If Not Char.IsWhiteSpace(text(i)) Then Return defaultEncoding
        Next

        Dim e As Encoding

        ' if it starts with "<", can be an XML file.
        ' Tries to read "encoding" attribute from root element

        e = CommandLine.DetectXmlEncoding(text)
        ' An XML declaration takes precedence over an HTML meta charset.
        If e Is Nothing Then e = CommandLine.DetectHtmlEncoding(text)

        Return If(e, defaultEncoding)

    End Function

    Private Shared Function DetectXmlEncoding(text As String) As Encoding

        If String.IsNullOrEmpty(text) Then Return Nothing

        ' Only a double-quoted encoding value is captured, as in encoding="utf-8".
        Dim xmlDeclStartRx As New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim m As Match = xmlDeclStartRx.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            ' An unknown or unsupported encoding name gives Nothing instead of an exception.
            If m.Success Then Return Encoding.GetEncoding(m.Groups(1).Value)
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        End Try

        Return Nothing

    End Function

    Private Shared Function DetectHtmlEncoding(text As String) As Encoding

        If String.IsNullOrEmpty(text) Then Return Nothing

        ' The charset value runs up to the next quote, which fits content="text/html;
        ' charset=utf-8" and charset="utf-8", and yields "utf-8".
        Dim htmlHeadStartRx As New Regex("<meta [^<]*?charset=[""']?([^""']+)")
        Dim m As Match = htmlHeadStartRx.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            If m.Success Then Return Encoding.GetEncoding(m.Groups(1).Value)
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        End Try

        Return Nothing

    End Function

    Friend Shared Function GetEncoding(encoding As Encoding, writeBOM As Boolean) As Encoding

        If encoding Is Nothing Then Return encoding
        ' An encoding whose byte order mark setting already matches is returned unchanged.
        If writeBOM AndAlso encoding.GetPreamble().Length > 0 Then Return encoding
        If Not writeBOM AndAlso encoding.GetPreamble().Length = 0 Then Return encoding

        Select Case encoding.CodePage
            Case Encoding.UTF8.CodePage
                ' Example: UTF-8 with a mark and writeBOM False gives UTF-8 without a mark.
                Return New UTF8Encoding(writeBOM)
            Case Encoding.Unicode.CodePage
                Return New UnicodeEncoding(False, writeBOM)
            Case Encoding.BigEndianUnicode.CodePage
                Return New UnicodeEncoding(True, writeBOM)
            Case Encoding.UTF32.CodePage
                ' The rebuilt UTF-32 encoding is little-endian. Code pages not listed here are
                ' returned unchanged, even when a mark is requested.
                Return New UTF32Encoding(False, writeBOM)
        End Select

        Return encoding

    End Function

End Class
End Namespace
