Imports Xunit
Imports Cleaner = Galtario.Data.Converters.Parsers.HtmlCleaner

''' <summary>
''' The rules of the HTML cleaner. Its settings are shared, so each test puts them back.
''' </summary>
Public Class HtmlCleanerTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Cleaner.CutComments = False
        Cleaner.CutScripts = Nothing
        Cleaner.CutStyles = Nothing
        Cleaner.SetCutTags(Nothing)
        Cleaner.SetCutAttributes(Nothing)
        Cleaner.SetCutIDs(Nothing)
    End Sub

    ''' <summary>The cleaned page with its line breaks shown as "|".</summary>
    Private Shared Function Clean(html As String) As String
        Return Cleaner.GetPageHtml(html).Replace(Environment.NewLine, "|")
    End Function

    <Fact>
    Public Sub ScriptsAndStylesAreCutUnlessKeptAndTheirTextIsNotRead()
        Const html = "<p>a<!-- c --><script>if (a<b) x = ""</p><table>"";</script><style>p{}</style>b</p>"
        Assert.Equal("<p>a<!-- c -->b</p>", Clean(html))

        Cleaner.CutComments = True
        Cleaner.CutScripts = False
        Cleaner.CutStyles = True
        Assert.Equal("<p>a|<script>if (a<b) x = ""</p><table>"";</script>b</p>", Clean(html))

        ' An unterminated comment runs to the end of the page.
        Assert.Equal("<p>a</p>", Clean("<p>a<!-- <p>b</p>"))
    End Sub

    <Fact>
    Public Sub MissingEndTagsAreAddedAndStrayOnesDropped()
        Assert.Equal("<table>|<tr>|<td>1</td>|<td>2</td></tr>|<tr>|<td>3</td></tr></table>",
                     Clean("<table><tr><td>1<td>2<tr><td>3</table>"))
        ' A cell of an inner table does not end the outer cell; the next outer cell does.
        Assert.Equal("<table>|<tr>|<td>|<table>|<tr>|<td>x</td></tr></table></td>|<td>y</td></tr></table>",
                     Clean("<table><tr><td><table><tr><td>x</table><td>y</table>"))
        Assert.Equal("<ul>|<li>a</li>|<li>b <b>c</b></li></ul>|<div>d</div>",
                     Clean("<ul><li>a<li>b <b>c</span></ul></li><div>d"))
    End Sub

    <Fact>
    Public Sub TagsAndAttributesAreWrittenInOneForm()
        Assert.Equal("a|<br />b<img src=""a.png"" alt=""it&quot;s"" /><input disabled />|<p class=""x"">c</p>",
                     Clean("a<BR>b<IMG SRC=a.png Alt='it""s'></img><input disabled/><P CLASS=x>c"))
        ' White space collapses outside pre; a "<" that starts no tag is text.
        Assert.Equal("<p>a < b</p>|<pre> x   y </pre>", Clean("<p>  a  <  b  </p>" & vbLf & "<pre> x   y </pre>"))
    End Sub

    <Fact>
    Public Sub CutTagsIdsAndAttributesAreRemoved()
        Cleaner.SetCutIDs("menu")
        Cleaner.SetCutTags("<span/>; i")
        Cleaner.SetCutAttributes("style,onclick")
        Assert.Equal("<p class=""k"">a d</p>",
                     Clean("<div id=menu><div>in</div>still</div><p class=k style='x' onclick=go()>a <span>b<span>c</span></span><i>e</i> d</p>"))
        ' A cut element left open ends with the element that holds it.
        Assert.Equal("<div>a</div>|<p>b</p>", Clean("<div>a<span>x</div><p>b</p>"))
    End Sub

End Class
