Imports System.IO
Imports System.Xml

Public Module Program
    ' Converts each package file of an extracted archive folder into an MSG file in the output folder.
    Public Function Main(ByVal args As String()) As Integer
        If (args.Length <> 2) Then
            Console.WriteLine("Usage: mono MsgArchiveViewer.exe <archive folder> <output folder>")
            Return 1
        End If
        Directory.CreateDirectory(args(1))
        Dim converter As New MSGConverter(args(1))
        Dim nResult As Integer = 0
        For Each MessageFile As FileInfo In New DirectoryInfo(args(0)).GetFiles()
            ' Attachment files lie beside the packages; whatever is not a package is passed over.
            Dim MessageDocument As New XmlDocument
            Try
                MessageDocument.Load(MessageFile.FullName)
            Catch ex As XmlException
                Continue For
            End Try
            If (MessageDocument.SelectSingleNode("/*/msg") Is Nothing) Then Continue For
            Try
                converter.ProcessMessage(MessageFile, MessageDocument)
            Catch ex As Exception
                Console.Error.WriteLine($"Error converting {MessageFile.Name}: {ex.Message}")
                nResult = 1
            End Try
        Next
        converter.Finish()
        Return nResult
    End Function
End Module
