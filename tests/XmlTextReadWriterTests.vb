' All tests sit in one class, so xunit runs them one at a time: the temporary file __temp.xml and
' the current directory are shared by the whole process.
Public Class XmlTextReadWriterTests
    Implements IDisposable

    ''' <summary>
    ''' Gives CopyNodes each case it handles: an apostrophe inside a double-quoted value, an escaped
    ''' entity in text, two server elements with port 80 (one also carrying a prefixed attribute),
    ''' and a CDATA section.
    ''' </summary>
    Const Body As String = "<lib xmlns:x=""urn:x"">
  <client port=""80"" name=""o'k"">text &amp; more</client>
  <server port=""80"" x:id=""1"" />
  <server port=""80"" />
  <note><![CDATA[a<b]]></note>
</lib>"
    ReadOnly home As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' xunit builds a new instance for each test, so each test gets its own temporary directory.
    ''' The constructor makes it current so the relative file names resolve inside it.
    ''' </summary>
    ReadOnly dir As String = Directory.CreateTempSubdirectory().FullName

    Sub New()
        Directory.SetCurrentDirectory(dir)
        File.WriteAllText("in.xml", Body)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        ' The original directory is restored first so the temporary one is no longer current when
        ' it is deleted.
        Directory.SetCurrentDirectory(home)
        Directory.Delete(dir, True)
    End Sub

    ' Runs the program's loop over a reader-writer with a change for server port 80.
    Shared Sub Copy(ByVal rw As XmlTextReadWriter, Optional ByVal node As String = "server", Optional ByVal attrib As String = "port", Optional ByVal oldVal As String = "80", Optional ByVal newVal As String = "8080")
        rw.WriteStartDocument(False, "")
        rw.AddAttributeChange(node, attrib, oldVal, newVal)
        Program.CopyNodes(rw)
        rw.WriteEndDocument()
    End Sub

    <Fact>
    Sub RewritesToNamedFileChangingOnlyTheNamedNodeEveryTime()
        Assert.Equal(0, Program.Main({"in.xml", "out.xml", "server", "port", "80", "8080"}))
        ' Only the two server tags change: one Replace targets the port before x:id, the other the
        ' self-closing tag, so the client's port stays 80. EndsWith skips the declaration and
        ' header comment written before the body.
        Assert.EndsWith(Body.Replace("""80"" x", """8080"" x").Replace("""80"" /", """8080"" /"), File.ReadAllText("out.xml"))
        Assert.Equal(Body, File.ReadAllText("in.xml"))
    End Sub

    <Fact>
    Sub RewritesInPlace()
        Copy(New XmlTextReadWriter("in.xml"))
        Assert.Contains("<server port=""8080"" x:id", File.ReadAllText("in.xml"))
        ' Names the same file through a different path. The client's port is still 80 after the
        ' first call, so the change to 81 applies.
        Copy(New XmlTextReadWriter("in.xml", "./in.xml"), "client", "port", "80", "81")
        Assert.Contains("<client port=""81""", File.ReadAllText("in.xml"))
        Assert.False(File.Exists("__temp.xml"))
    End Sub

    <Fact>
    Sub RewritesIntoStream()
        Dim stream As New MemoryStream()
        Copy(New XmlTextReadWriter("in.xml", stream))
        Assert.Contains("<server port=""8080"" />", Text.Encoding.UTF8.GetString(stream.ToArray()))
    End Sub

    <Fact>
    Sub WritesHeaderComments()
        Dim header = Function(start As Action(Of XmlTextReadWriter)) As String
                         Dim rw As New XmlTextReadWriter("in.xml", "out.xml")
                         start(rw)
                         Program.CopyNodes(rw)
                         rw.WriteEndDocument()
                         Return File.ReadAllText("out.xml")
                     End Function
        Assert.Matches("^<\?xml version=""1.0""\?>\s*<!--ModIfied: [^>]+-->\s*<lib", header(Sub(rw) rw.WriteStartDocument()))
        Assert.DoesNotContain("<!--", header(Sub(rw) rw.WriteStartDocument(False, "")))
        ' True adds the ModIfied comment, and non-empty text follows it as a second comment.
        Assert.Matches("<!--ModIfied: [^>]+-->\s*<!--x-->", header(Sub(rw) rw.WriteStartDocument(True, "x")))
    End Sub

    <Fact>
    Sub MatchesQuotesAndCaseAndKeepsTextAfterAttributes()
        ' Matching is case-sensitive, so O'K leaves o'k unchanged.
        Copy(New XmlTextReadWriter("in.xml", "out.xml"), "client", "name", "O'K", "no")
        Assert.Contains("name=""o'k""", File.ReadAllText("out.xml"))
        Copy(New XmlTextReadWriter("in.xml", "out.xml"), "client", "name", "o'k", "it's")
        Assert.Contains("<client port=""80"" name=""it's"">text &amp; more</client>", File.ReadAllText("out.xml"))
    End Sub
End Class
