' Plain stand-in for Microsoft Outlook, which cannot run here. A mail item is kept in memory; Display writes it
' to standard output as its window would show it (to, subject, body, attachments). Nothing is sent.
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Class Application
        Public Function CreateItem(ItemType As OlItemType) As Object
            Return New _MailItem
        End Function
    End Class

    Public Class _MailItem
        Public Subject, Body, [To] As String, Attachments As New Attachments

        Public Sub Display(Optional Modal As Object = Nothing)
            Console.Out.WriteLine("To: " & [To])
            Console.Out.WriteLine("Subject: " & Subject)
            Console.Out.WriteLine(Body)
            For Each a In Attachments.L
                Console.Out.WriteLine("Attachment: " & a.DisplayName & vbTab & a.PathName & vbTab & a.Size & " bytes")
            Next
            Console.Out.Flush()
        End Sub
    End Class

    Public Class Attachments
        Friend L As New List(Of Attachment)

        Public Function Add(Source As Object, Optional [Type] As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim a As New Attachment With {.PathName = CStr(Source), .DisplayName = If(CStr(DisplayName), IO.Path.GetFileName(CStr(Source))), .Size = New IO.FileInfo(CStr(Source)).Length}
            L.Add(a)
            Return a
        End Function
    End Class

    Public Class Attachment
        Friend PathName, DisplayName As String, Size As Long
    End Class
End Namespace
