' Flattens an XML document into a two-column Key/Value table. ReadNode walks the tree depth-first
' and adds dotted paths and values to two parallel lists. The first AddOutputValues can keep only
' the keys under given root paths and shorten them, then hands the lists to the second, which
' builds the array indexed (column, row) with the headers in row 0.
Option Strict On
Imports System.Globalization
Imports System.Xml

Namespace Converters.Parsers

    Friend NotInheritable Class ParserRowValues
        Private Sub New()
        End Sub

        Friend Shared Sub ParseXmlValues(
            ByVal text As String,
            ByRef arr As Object(,),
            ByVal rootPath As String
        )
            Dim doc As New XmlDocument
            Try
                ' Text that is not well-formed XML returns at once, so arr keeps whatever the
                ' caller passed in.
                doc.LoadXml(text)
            Catch ex As XmlException
                Exit Sub
            End Try

            Dim e As XmlElement = doc.DocumentElement()
            Dim keys As New List(Of String)
            Dim values As New List(Of Object)
            ' The root's local name starts every key, so a root path must begin with it or with
            ' "*".
            ReadNode(e, e.LocalName, keys, values)
            AddOutputValues(keys, values, arr, rootPath)
        End Sub

        ''' <summary>
        ''' Keys and values stay paired by index. Attributes become "parent.#name", and repeated
        ''' siblings get an item index, so two &lt;item&gt; children give "parent.item.0" and
        ''' "parent.item.1".
        ''' </summary>
        Private Shared Sub ReadNode(
            ByVal e As XmlNode,
            ByVal parent As String,
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object)
        )
            If e Is Nothing Then Exit Sub
            If Not e.Attributes Is Nothing Then
                For Each a As XmlAttribute In e.Attributes
                    keys.Add(parent & ".#" & a.LocalName)
                    values.Add(a.Value)
                Next
            End If
            If e.HasChildNodes Then
                Dim ix As Integer = 0
                For Each x As XmlNode In e.ChildNodes
                    ' A child counts as repeated when its previous or next sibling has the same
                    ' name.
                    Dim isArray As Boolean = ((Not x.NextSibling Is Nothing) AndAlso (x.NextSibling.Name = x.Name)) _
                                             OrElse ((Not x.PreviousSibling Is Nothing) AndAlso (x.PreviousSibling.Name = x.Name))
                    If x.HasChildNodes Then
                        ReadNode(x, parent & "." & x.LocalName _
                                 & If(isArray, String.Format(CultureInfo.InvariantCulture, ".{0}", ix), ""),
                                 keys, values)
                    ElseIf x.Name = "#text" Then
                        ' A text child is stored under the element's own path, with no ".#text"
                        ' suffix.
                        keys.Add(parent)
                        values.Add(x.Value)
                    Else
                        keys.Add(parent & "." & x.LocalName)
                        values.Add(x.Value)
                    End If
                    If isArray Then
                        ix += 1
                    End If
                Next
            Else
                ' A node with no children is stored under its own path with its Value, which is
                ' Nothing for an element.
                keys.Add(parent)
                values.Add(e.Value)
            End If
        End Sub

        Friend Shared Sub AddOutputValues(
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object),
            ByRef arr As Object(,),
            ByVal rootPath As String
        )
            If keys.Count = 0 Then Exit Sub
            Dim rootPaths As New List(Of IList(Of String))
            ' Adjust root elements if root path has been submitted
            If Not rootPath Is Nothing Then
                ' Root paths are separated by ";" or ",", and each is then split on dots into
                ' segments.
                Dim path() As String = rootPath.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For ix As Integer = 0 To path.Length - 1
                    rootPaths.Add(path(ix).Split("."c))
                Next
                Dim sa() As String
                ' The keys are walked backwards, so RemoveAt never shifts a key that is still to
                ' be checked.
                For keyIx As Integer = keys.Count - 1 To 0 Step -1
                    Dim keep As Boolean = True
                    sa = keys(keyIx).Split("."c)
                    For rootIx As Integer = 0 To path.Length - 1
                        If rootPaths(rootIx).Count <= sa.Length Then
                            Dim found As Boolean = True
                            For rx As Integer = rootPaths(rootIx).Count - 1 To 0 Step -1
                                ' "*" matches any segment, and other segments compare without
                                ' case. The first root path that matches wins.
                                If rootPaths(rootIx)(rx) = "*" Then
                                    '* Do nothing, correspondence found
                                ElseIf String.Equals(rootPaths(rootIx)(rx), sa(rx), StringComparison.OrdinalIgnoreCase) Then
                                    '* Do nothing, correspondence found
                                Else
                                    '* Correspondence not found, stop searching
                                    found = False
                                    Exit For
                                End If
                            Next
                            ' A key must be longer than the path. With "feed.entry", the key
                            ' "feed.entry.0.title" becomes "0.title", while "feed.entry" itself is
                            ' dropped.
                            If found AndAlso sa.Length > rootPaths(rootIx).Count Then
                                Dim k As String = String.Join(".", sa, rootPaths(rootIx).Count, sa.Length - rootPaths(rootIx).Count)
                                keys(keyIx) = k
                                keep = False
                                Exit For
                            End If
                        End If
                    Next
                    If keep Then
                        keys.RemoveAt(keyIx)
                        values.RemoveAt(keyIx)
                    End If
                Next
            End If
            AddOutputValues(keys, values, arr)
        End Sub

        Friend Shared Sub AddOutputValues(
            ByVal keys As IList(Of String),
            ByVal values As IList(Of Object),
            ByRef arr As Object(,)
        )
            If keys.Count = 0 Then Exit Sub
            ' This gives 2 columns and keys.Count + 1 rows, so key ix goes to row ix + 1 under the
            ' header row.
            ReDim arr(1, keys.Count)
            arr(0, 0) = "Key"
            arr(1, 0) = "Value"
            For ix As Integer = 0 To keys.Count - 1
                arr(0, ix + 1) = keys(ix)
                arr(1, ix + 1) = values(ix)
            Next
        End Sub

    End Class

End Namespace
