''' <summary>A list printed and mailed as PDF through Outlook.</summary>
Public Class MailTests
    ''' <summary>
    ''' Selects the item whose text matches exactly and deselects every other item, so one list
    ''' stays selected. The checks that follow read how the form reacted to that selection.
    ''' </summary>
    Private Shared Sub SelectList(form As Form, name As String)
        Dim view = Ctl(Of ListView)(form, "listView1")
        For Each item As ListViewItem In view.Items
            item.Selected = (item.Text = name)
        Next
    End Sub

    ''' <summary>
    ''' The mail is read from console output. Console.Out is redirected around the click and
    ''' restored in Finally, so a failing click does not leave the console captured.
    ''' </summary>
    Public Sub AusdruckMailsTheListAsPdfToItsOwners()
        Dim form = Open(DemoLine())
        SelectList(form, "HL 102 Eichhalde")
        Check(Ctl(Of CheckBox)(form, "cbEmail").Checked, "the e-mail box ticked")
        Dim shown As New IO.StringWriter, console0 = Console.Out
        Console.SetOut(shown)
        Try
            Ctl(Of Button)(form, "btnAusdruck").PerformClick()
        Finally
            Console.SetOut(console0)
        End Try
        form.Close()
        Dim mail = shown.ToString()
        Check(mail.Contains("To: josef.huber@example.org; anna.maier@example.org"), "both owners' addresses, got " & mail)
        Check(mail.Contains("Subject: Holzliste zur Information"), "the subject from the settings")
        Check(mail.Contains("anbei erhalten Sie die Holzliste als PDF"), "the text from the settings")
        Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), "HL 102 Eichhalde.pdf")
        ' The attachment line holds the display name, a tab, and the full path in the temp folder,
        ' named after the list.
        Check(mail.Contains("Attachment: HL 102 Eichhalde.pdf" & vbTab & pdf), "the PDF attached")
        Check(IO.File.ReadAllText(pdf).StartsWith("%PDF") AndAlso New IO.FileInfo(pdf).Length > 1000, "the PDF written")
    End Sub

    ''' <summary>
    ''' The box ticks only when the selected list has an address and lMailSenden is nonzero. The
    ''' test covers three cases: no address, both conditions met, and the setting cleared.
    ''' </summary>
    Public Sub BoxTicksOnlyWithAnAddressAndTheSetting()
        Dim form = Open(DemoLine())
        Dim box = Ctl(Of CheckBox)(form, "cbEmail")
        SelectList(form, "HL 103 Mühlberg")
        Check(Not box.Checked, "no address, no tick")
        SelectList(form, "HL 101 Hirschgraben")
        Check(box.Checked, "address and setting tick it")
        form.lMailSenden = 0
        SelectList(form, "HL 102 Eichhalde")
        Check(Not box.Checked, "no tick without the setting")
        form.Close()
    End Sub

    Public Sub DocumentTypesHideTheBox()
        Dim form = Open(DemoLine(belegart:="ANGEBOT", id:="21"))
        Dim box = Ctl(Of CheckBox)(form, "cbEmail")
        ' A start line with a document type both hides the box and unticks it.
        Check(Not box.Visible AndAlso Not box.Checked, "the e-mail box hidden and cleared")
        form.Close()
    End Sub
End Class
