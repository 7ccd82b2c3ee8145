Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports MsgReader.Outlook
Imports Xunit

''' <summary>
''' Each test builds a temporary archive folder of package XML files and attachment files, runs
''' Program.Main or a private MSGConverter method, and checks the result. The produced MSG files are
''' read back with MsgReader to check sender, recipients, subject, body, send time and attachments.
''' Private methods are reached through reflection on a fresh MSGConverter. The output folder sits
''' inside the archive folder, so one recursive delete removes both.
''' </summary>
Public Class ConverterTests
    Private Const From As String = "<from><type>user</type><realname>Ann Lee</realname><username>alee</username><email>ann@example.com</email></from>"

    ' A new archive folder holding the given files (name, content)
    Private Shared Function NewArchive(ParamArray Files As String()) As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(strFolder)
        ' Files must come as name, content pairs; an odd count makes Files(i + 1) run past the end
        ' of the array.
        For i As Integer = 0 To Files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(strFolder, Files(i)), Files(i + 1))
        Next
        Return strFolder
    End Function

    Private Shared Function Package(ByVal Head As String, ByVal Body As String) As String
        ' Head is spliced inside the address element, so a head that needs a sibling such as
        ' attachment closes address first and reopens it afterwards.
        Return $"<msgarchive><msg><head><address>{From}{Head}</address><timestamp>2024-03-05T14:30:00Z</timestamp><subject>Report</subject></head><body>{Body}</body></msg></msgarchive>"
    End Function

    Private Shared Function CallPrivate(ByVal Name As String, ByVal Arg As Object) As String
        ' Arg is passed as the only argument of the named non-public instance method.
        Return GetType(MSGConverter).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(New MSGConverter(""), {Arg})
    End Function

    <Fact>
    Public Sub MainConvertsEachPackageOfTheArchive()
        Dim strHead As String = "<to><type>guest</type><email>bob@example.com</email></to><to><type>group</type><name>Ops</name><id>7</id></to><cc><type>guest</type><email>cy@example.com</email></cc>" &
            "</address><attachment><id>2001</id><originalfilename>notes.txt</originalfilename></attachment><address>"
        ' The body is escaped twice: loading the XML turns &amp;lt; into &lt;, and the decode
        ' before formatting turns that into <p>Hello &lt;b&gt;</p>. Tags are then stripped and the
        ' rest decoded, giving "Hello <b>" and a line break. File 2001 is not XML, so Main passes
        ' over it.
        Dim strArchive As String = NewArchive("1001", Package(strHead, "&amp;lt;p&amp;gt;Hello &amp;amp;lt;b&amp;amp;gt;&amp;lt;/p&amp;gt;"),
                                             "1002", Package("", "Second&lt;br&gt;"), "2001", "attached bytes")
        Dim strOut As String = Path.Combine(strArchive, "out")
        ' Main creates this folder, and GetFiles lists only files, so the nested folder is never
        ' read as input.
        Assert.Equal(0, Program.Main({strArchive, strOut}))

        Using msg As New Storage.Message(Path.Combine(strOut, "1001.msg"))
            Assert.Equal("Ann Lee (ID alee) <ann@example.com>", msg.Sender.DisplayName)
            Assert.Equal("ann@example.com", msg.Sender.Email)
            ' Type, display name and email are joined with no separator.
            Assert.Equal({"To bob@example.com", "To MOVEit Group: Ops (ID 7)", "Cc cy@example.com"}, msg.Recipients.Select(Function(r) $"{r.Type} {r.DisplayName}{r.Email}"))
            Assert.Equal("Report", msg.Subject)
            Assert.Equal("Hello <b>" & Environment.NewLine, msg.BodyText)
            Assert.Equal(New DateTimeOffset(2024, 3, 5, 14, 30, 0, TimeSpan.Zero), msg.SentOn.Value)
            Dim attachments = msg.Attachments.Cast(Of Storage.Attachment).ToList
            ' After the listed attachments, the package file itself is attached under a fixed
            ' name.
            Assert.Equal({"notes.txt", "MOVEitDMZ_Raw.xml"}, attachments.Select(Function(a) a.FileName))
            Assert.Equal("attached bytes", Text.Encoding.UTF8.GetString(attachments(0).Data))
            Assert.Equal(File.ReadAllBytes(Path.Combine(strArchive, "1001")), attachments(1).Data)
        End Using
        Using msg As New Storage.Message(Path.Combine(strOut, "1002.msg"))
            Assert.Equal("Second" & Environment.NewLine, msg.BodyText)
        End Using
        ' Only the two packages produce MSG files; the attachment file 2001 yields none.
        Assert.Equal(2, Directory.GetFiles(strOut).Length)
        Directory.Delete(strArchive, True)
    End Sub

    ''' <summary>
    ''' The type match ignores case, a user without email gets the registered-user form, an email
    ''' holding a comma moves into the parentheses, and an unknown type gives an empty string.
    ''' </summary>
    <Theory>
    <InlineData("<a><type>User</type><realname>Ann</realname><username>ann</username><email>a@x.org</email></a>", "Ann (ID ann) <a@x.org>")>
    <InlineData("<a><type>user</type><realname>Ann</realname><username>ann</username></a>", "Registered MOVEit User: Ann (ID ann)")>
    <InlineData("<a><type>user</type><realname>Ann</realname><username>ann</username><email>a@x.org,b@x.org</email></a>", "Ann (ID ann, a@x.org,b@x.org)")>
    <InlineData("<a><type>group</type><name>Ops</name><id>7</id></a>", "MOVEit Group: Ops (ID 7)")>
    <InlineData("<a><type>guest</type><email>g@x.org</email></a>", "g@x.org")>
    <InlineData("<a><type>robot</type><email>r@x.org</email></a>", "")>
    Public Sub FormatAddressStringFollowsTheAddressType(ByVal Xml As String, ByVal Expected As String)
        Dim doc As New XmlDocument
        doc.LoadXml(Xml)
        Assert.Equal(Expected, CallPrivate("FormatAddressString", doc.DocumentElement))
    End Sub

    <Fact>
    Public Sub FormatBodyTurnsTagsIntoLinesAndDecodesAfterStripping()
        Dim nl As String = Environment.NewLine
        ' A line break with its indentation collapses to one space. Both br forms and closing p
        ' and div tags end a line, and a list item starts with " * ". &lt;b&gt; is decoded only
        ' after tags are stripped, so it survives as the text <b>.
        Assert.Equal($"a b{nl}c{nl}d{nl}e{nl}{nl} * x{nl}<b>", CallPrivate("FormatBody", "a" & vbCrLf & "   b<BR />c</p>d<br>e</div><ul class=""l""><li>x</li></ul>&lt;b&gt;"))
    End Sub

    <Fact>
    Public Sub PackageWithMissingAttachmentFailsAloneAndIsNamed()
        Dim strHead As String = "</address><attachment><id>2009</id><originalfilename>gone.txt</originalfilename></attachment><address>"
        Dim strArchive As String = NewArchive("1001", Package(strHead, "Lost"), "1002", Package("", "Kept"))
        Dim strOut As String = Path.Combine(strArchive, "out")
        Dim errors As New StringWriter
        Dim stdErr As TextWriter = Console.Error
        ' Console.Error is captured to check the error names the file, and restored in Finally so
        ' a failed assert does not leave it redirected.
        Console.SetError(errors)
        Try
            Assert.Equal(1, Program.Main({strArchive, strOut}))
        Finally
            Console.SetError(stdErr)
        End Try
        Assert.Contains("1001", errors.ToString)
        ' Package 1001 fails on its missing attachment 2009, yet 1002 is still converted and no
        ' 1001.msg is left behind.
        Assert.Equal({Path.Combine(strOut, "1002.msg")}, Directory.GetFiles(strOut))
        Directory.Delete(strArchive, True)
    End Sub
End Class
