Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml

Public Class MSGConverter
    Inherits ConverterBase
    Public Sub New(ByVal OutputPath As String)
        MyBase.New(OutputPath)
    End Sub
    ''' <summary>
    ''' Left empty because each message's file is opened and closed within its own ProcessMessage
    ''' call, so nothing carries over between messages.
    ''' </summary>
    Public Overrides Sub Finish()
    End Sub
    Public Overrides Sub ProcessMessage(ByRef MessageFile As FileInfo, ByRef MessageDocument As XmlDocument)
        ' The .msg extension is appended to the full source name rather than replacing it, so
        ' "m1.xml" becomes "m1.xml.msg".
        Dim strMSGFilename As String = Path.Combine(m_outputpath, MessageFile.Name & ".msg")
        Debug("Creating MSG file " & strMSGFilename)
        ' The returned handle identifies this message's writer in every later interop call, up to
        ' the ProcessMSGWriter call that closes it.
        Dim hFile As UInteger = MSGWriterInterop.CreateMSGWriter(strMSGFilename)

        Dim nErr As Integer
        Try
            Dim addressFrom As XmlElement = MessageDocument.SelectSingleNode("/*/msg/head/address/from")
            Dim addressStr As String = FormatAddressString(addressFrom)
            ' The sender goes in twice: first the formatted display string, then the bare email
            ' child, which is empty when the element has none.
            nErr = MSGWriterInterop.put_From(hFile, addressStr)
            If (nErr <> 0) Then
                Throw New Exception($"Error {nErr} writing sender string '{addressStr}' to MSG file")
            Else
                addressStr = GetAddressChildNode(addressFrom, "email")
                nErr = MSGWriterInterop.put_FromEmail(hFile, addressStr)
                If (nErr <> 0) Then
                    Throw New Exception($"Error {nErr} writing sender email address '{addressStr}' to MSG file")
                End If
            End If

            Dim recipstr As String = String.Empty ' This variable will get reused for each recipient line
            Dim recipients As New List(Of String) ' Each group of recipients can have many entries
            ' Each of the to, cc and bcc groups is collected, joined with semicolons and written
            ' only when it has at least one entry. An address of unknown type formats as empty,
            ' leaving a gap such as "a;;b".
            For Each recip As XmlElement In MessageDocument.SelectNodes("/*/msg/head/address/to")
                recipients.Add(FormatAddressString(recip))
            Next
            If (recipients.Count > 0) Then
                recipstr = String.Join(";", recipients.ToArray)
                nErr = MSGWriterInterop.put_To(hFile, recipstr)
                If (nErr <> 0) Then
                    Throw New Exception($"Error {nErr} writing recipient string '{recipstr}' to MSG file")
                End If
            End If

            recipients = New List(Of String)
            For Each recip As XmlElement In MessageDocument.SelectNodes("/*/msg/head/address/cc")
                recipients.Add(FormatAddressString(recip))
            Next
            If (recipients.Count > 0) Then
                recipstr = String.Join(";", recipients.ToArray)
                nErr = MSGWriterInterop.put_CC(hFile, recipstr)
                If (nErr <> 0) Then
                    Throw New Exception($"Error {nErr} writing recipient string '{recipstr}' to MSG file")
                End If
            End If

            recipients = New List(Of String)
            For Each recip As XmlElement In MessageDocument.SelectNodes("/*/msg/head/address/bcc")
                recipients.Add(FormatAddressString(recip))
            Next
            If (recipients.Count > 0) Then
                recipstr = String.Join(";", recipients.ToArray)
                nErr = MSGWriterInterop.put_BCC(hFile, recipstr)
                If (nErr <> 0) Then
                    Throw New Exception($"Error {nErr} writing recipient string '{recipstr}' to MSG file")
                End If
            End If

            ' DateTime.Parse reads the text with the current culture, and a value without an
            ' offset is treated as local time before it is converted to UTC.
            Dim SendStamp As Date = DateTime.Parse(MessageDocument.SelectSingleNode("/*/msg/head/timestamp").InnerText).ToUniversalTime
            ' Send UTC time to the MSG file because otherwise it decides to calculate everything in local time according to how the computer is currently configured
            nErr = MSGWriterInterop.put_DeliveryDateUTC(hFile, SendStamp.Month, SendStamp.Day, SendStamp.Year, SendStamp.Hour, SendStamp.Minute, SendStamp.Second)
            If (nErr <> 0) Then
                Throw New Exception($"Error {nErr} writing send stamp '{SendStamp.ToString}' to MSG file")
            End If

            addressStr = MessageDocument.SelectSingleNode("/*/msg/head/subject").InnerText
            nErr = MSGWriterInterop.put_Subject(hFile, addressStr)
            If (nErr <> 0) Then
                Throw New Exception($"Error {nErr} writing subject '{addressStr}' to MSG file")
            End If

            ' The raw body text passes through DerefTags first, and that result is then flattened
            ' to plain text by FormatBody before it is written.
            nErr = MSGWriterInterop.put_MessageBody(hFile, FormatBody(DerefTags(MessageDocument.SelectSingleNode("/*/msg/body").InnerText)))
            If (nErr <> 0) Then
                Throw New Exception($"Error {nErr} writing body to MSG file")
            End If

            For Each attachment As AttachmentInfo In GetAttachments(MessageFile, MessageDocument)
                Dim strFilename As String = attachment.FileInfo.FullName
                ' Each attachment's stored file is written from its real path, but it is shown
                ' under the name in its originalfilename child, which must be present.
                Dim strOriginalFilename As String = attachment.XMLElement.SelectSingleNode("originalfilename").InnerText
                nErr = MSGWriterInterop.put_AttachmentFileName(hFile, strFilename, strOriginalFilename)
                If (nErr <> 0) Then
                    Throw New Exception($"Error {nErr} writing attachment {strFilename} ({strOriginalFilename}) to MSG file")
                End If
            Next
            ' include original archive file in the MSG as well
            Dim strFullPathAttachmentFilename As String = MessageFile.FullName
            ' The source XML file is always added last under this fixed display name, after any
            ' listed attachments.
            Dim strOrigFname As String = "MOVEitDMZ_Raw.xml"
            nErr = MSGWriterInterop.put_AttachmentFileName(hFile, strFullPathAttachmentFilename, strOrigFname)
            If (nErr <> 0) Then
                Throw New Exception($"Error {nErr} writing archive file {MessageFile.FullName} as attachment to MSG file")
            End If
        Catch
            ' Close the writer of a message that failed, and drop the partial MSG file it leaves
            MSGWriterInterop.ProcessMSGWriter(hFile)
            File.Delete(strMSGFilename)
            Throw
        End Try

        ' Close the MSG file
        nErr = MSGWriterInterop.ProcessMSGWriter(hFile)
        If (nErr <> 0) Then
            Throw New Exception($"Error {nErr} closing MSG file")
        End If
    End Sub
    ' Format a MOVEit address node into an Outlook-compatible string:
    '  MOVEit Registered User - "Real Name (ID Username) <Email Address>"
    '  MOVEit Group - "MOVEit Group: Name (ID Group ID)"
    '  MOVEit Guest - just the Email address
    Private Function FormatAddressString(ByRef AddressNode As XmlElement) As String
        ' The type child is required, because InnerText is read from whatever SelectSingleNode
        ' returns. The comparison ignores case, so "User" and "user" take the same branch.
        Dim Type As String = AddressNode.SelectSingleNode("type").InnerText
        Dim Email As String = GetAddressChildNode(AddressNode, "email")
        Select Case Type.ToLower
            Case "user"
                If (Email = String.Empty) Then
                    Return ($"Registered MOVEit User: {GetAddressChildNode(AddressNode, "realname")} (ID {GetAddressChildNode(AddressNode, "username")})")
                Else
                    ' An email containing a comma goes inside the parentheses instead of angle
                    ' brackets, giving "Ann (ID ann1, x,y)" rather than "Ann (ID ann1) <x,y>".
                    If (Email.Contains(",")) Then
                        Return ($"{GetAddressChildNode(AddressNode, "realname")} (ID {GetAddressChildNode(AddressNode, "username")}, {Email})")
                    Else
                        Return ($"{GetAddressChildNode(AddressNode, "realname")} (ID {GetAddressChildNode(AddressNode, "username")}) <{Email}>")
                    End If
                End If
            Case "group"
                Return ($"MOVEit Group: {GetAddressChildNode(AddressNode, "name")} (ID {GetAddressChildNode(AddressNode, "id")})")
            Case "guest"
                Return (Email)
            Case Else
                ' An unrecognised type yields an empty string rather than an error, so the caller
                ' still adds an entry for it.
                Return (String.Empty)
        End Select
    End Function
    ''' <summary>
    ''' Returns the text of the first matching child, or an empty string when there is none. This
    ''' lets optional fields such as email or realname be missing without raising an exception.
    ''' </summary>
    Private Function GetAddressChildNode(ByRef AddressNode As XmlElement, ByVal ChildNodeName As String) As String
        If (AddressNode.SelectNodes(ChildNodeName).Count > 0) Then
            Return AddressNode.SelectSingleNode(ChildNodeName).InnerText
        Else
            Return String.Empty
        End If
    End Function
    Private Function FormatBody(ByVal BodyStr As String) As String
        ' Line breaks in the HTML source carry no meaning, so they become spaces first. Only the
        ' tags converted below produce real newlines.
        BodyStr = BodyStr.Replace(ControlChars.Cr, " "c)
        BodyStr = BodyStr.Replace(ControlChars.Lf, " "c)
        ' A single Replace is not enough, because "    " becomes "  " after one pass. The loop
        ' repeats until no double space remains, so "a\r\n  b<br/>c" ends up as "a b" followed by
        ' a newline and "c".
        While (BodyStr.Contains("  "))
            BodyStr = BodyStr.Replace("  ", " ")
        End While
        BodyStr = Regex.Replace(BodyStr, "\<br\s*\/?\>", Environment.NewLine, RegexOptions.IgnoreCase)
        BodyStr = Regex.Replace(BodyStr, "\<\/p\>", Environment.NewLine, RegexOptions.IgnoreCase)
        BodyStr = Regex.Replace(BodyStr, "\<\/li\>", Environment.NewLine, RegexOptions.IgnoreCase)
        BodyStr = Regex.Replace(BodyStr, "\<\/div\>", Environment.NewLine, RegexOptions.IgnoreCase)
        ' List openers become a newline, and the list-item rule after it turns each item start
        ' into " * ". Both must run before the catch-all pattern removes every remaining tag.
        BodyStr = Regex.Replace(BodyStr, "\<[uo]l.*?\>", Environment.NewLine, RegexOptions.IgnoreCase)
        BodyStr = Regex.Replace(BodyStr, "\<li.*?\>", " * ", RegexOptions.IgnoreCase)
        ' The lazy ".*?" stops at the first ">", so each tag is removed separately instead of
        ' everything between the first "<" and the last ">".
        BodyStr = Regex.Replace(BodyStr, "\<.*?\>", String.Empty, RegexOptions.IgnoreCase)
        ' Decoding comes after tag stripping, so an encoded "&lt;b&gt;" survives as the literal
        ' text "<b>" instead of being removed as a tag.
        BodyStr = HttpUtility.HtmlDecode(BodyStr)
        Return BodyStr
    End Function
End Class
#Region "MSGWriter.dll VB API Interface Definition"
''' <summary>
''' Declare Ansi marshals every string as single-byte ANSI text, so characters outside the system
''' code page may not reach the file unchanged. Every function returning Int32 is treated by the
''' caller as successful only when it returns 0.
''' </summary>
Friend Class MSGWriterInterop

    Declare Ansi Function CreateMSGWriter Lib "MSGWriter.dll" Alias "CreateMSGWriter" (ByVal strFullPathMSGFilename As String) As UInt32
    Declare Ansi Function put_From Lib "MSGWriter.dll" Alias "put_From" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_FromEmail Lib "MSGWriter.dll" Alias "put_FromEmail" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_To Lib "MSGWriter.dll" Alias "put_To" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_CC Lib "MSGWriter.dll" Alias "put_CC" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_BCC Lib "MSGWriter.dll" Alias "put_BCC" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_Subject Lib "MSGWriter.dll" Alias "put_Subject" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_MessageBody Lib "MSGWriter.dll" Alias "put_MessageBody" (ByVal hMsgWriter As UInt32, ByVal str As String) As Int32
    Declare Ansi Function put_DeliveryDateUTC Lib "MSGWriter.dll" Alias "put_DeliveryDateUTC" (ByVal hMsgWriter As UInt32, ByVal nMonth As Int32, ByVal nDay As Int32, ByVal nYear As Int32, ByVal nHour As Int32, ByVal nMinute As Int32, ByVal nSecond As Int32) As Int32
    Declare Ansi Function put_AttachmentFileName Lib "MSGWriter.dll" Alias "put_AttachmentFileName" (ByVal hMsgWriter As UInt32, ByVal strFullPathAttachmentFilename As String, ByVal DisplayName As String) As Int32
    ''' <summary>
    ''' Closes the writer for the given handle, and its return code is checked the same way as the
    ''' put_ calls.
    ''' </summary>
    Declare Ansi Function ProcessMSGWriter Lib "MSGWriter.dll" Alias "ProcessMSGWriter" (ByVal hMsgWriter As UInt32) As Int32

End Class
#End Region
