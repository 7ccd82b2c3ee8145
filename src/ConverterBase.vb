Imports System.IO
Imports System.Web
Imports System.Xml

Public MustInherit Class ConverterBase
    ' The folder that ProcessMessage writes its output files into
    Protected m_outputpath As String
    Public Sub New(ByVal OutputPath As String)
        m_outputpath = OutputPath
    End Sub
    Public MustOverride Sub Finish()
    Public MustOverride Sub ProcessMessage(ByRef MessageFile As FileInfo, ByRef MessageDocument As XmlDocument)
    Protected Sub Debug(ByVal Message As String)
        Console.WriteLine(Message)
    End Sub
    ' The archive keeps the body's HTML entity-escaped, so one level of decoding turns it back into markup.
    Protected Function DerefTags(ByVal BodyStr As String) As String
        Return HttpUtility.HtmlDecode(BodyStr)
    End Function
    ' Each attachment file lies beside the package file, named by the attachment's "id" child.
    Protected Function GetAttachments(ByRef MessageFile As FileInfo, ByRef MessageDocument As XmlDocument) As List(Of AttachmentInfo)
        Dim attachments As New List(Of AttachmentInfo)
        For Each attachment As XmlElement In MessageDocument.SelectNodes("/*/msg/head/attachment")
            Dim strFilename As String = Path.Combine(MessageFile.DirectoryName, attachment.SelectSingleNode("id").InnerText)
            attachments.Add(New AttachmentInfo With {.FileInfo = New FileInfo(strFilename), .XMLElement = attachment})
        Next
        Return attachments
    End Function
End Class

Public Class AttachmentInfo
    Public FileInfo As FileInfo
    Public XMLElement As XmlElement
End Class
