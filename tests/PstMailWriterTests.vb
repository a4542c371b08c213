' Drives PstMailWriter as a COM client does and reads what each job left in the store file.
Public Class PstMailWriterTests
    Implements IDisposable

    ''' <summary>
    ''' Add_Contact arguments carry their values as runs joined by this marker, and Fields ends
    ''' every value with it.
    ''' </summary>
    Private Const Separator As String = "//||\//||\"
    ''' <summary>
    ''' xUnit builds a new instance for every fact, so each test gets its own random folder and
    ''' store file, and Dispose deletes them afterwards.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly storeFile As String = Path.Combine(dir, "test.pst")
    Private ReadOnly writer As New PstMailWriter()

    ''' <summary>
    ''' This runs before every fact. The store file therefore starts with one Store line and six
    ''' Folder lines before any item block, and Items relies on that.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        writer.OutlookStart()
        writer.CreatePST(storeFile, "Test Store")
        For Each name In {"Inbox", "Calendar", "Journal", "Notes", "Tasks", "Contacts"}
            writer.FolderCreate("\\Test Store\" & name)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' The saved items, one block of lines each, in the order they were saved.
    Private Function Items() As String()()
        ' Splitting on a newline followed by "Item: " puts the store and folder lines into the
        ' first chunk, which Skip(1) drops. For example, "Store…\r\nFolder…\r\nItem: X
        ' mail\r\nSubject: s\r\n\r\n" yields the chunks "Store…\r\nFolder…" and "X
        ' mail\r\nSubject: s\r\n\r\n". The prefix is added back, and RemoveEmptyEntries drops the
        ' blank line that Save writes after each block.
        Dim blocks = File.ReadAllText(storeFile).Split({Environment.NewLine & "Item: "}, StringSplitOptions.None).Skip(1)
        Return blocks.Select(Function(b) ("Item: " & b).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)).ToArray()
    End Function

    Private Function TempFile(name As String, content As String) As String
        Dim filePath = Path.Combine(dir, name)
        File.WriteAllText(filePath, content)
        Return filePath
    End Function

    Private Function Eml() As String
        ' The Date header is at +0000, and the stub keeps DateTimeOffset.DateTime, which is the
        ' wall-clock time as written. The test therefore expects 09:15:00 whatever the local time
        ' zone is.
        Return TempFile("in.eml", "From: Ann <ann@example.com>" & vbCrLf & "To: bob@example.com" & vbCrLf &
            "Subject: Imported" & vbCrLf & "Date: Tue, 01 Dec 2026 09:15:00 +0000" & vbCrLf & vbCrLf & "Imported text" & vbCrLf)
    End Function

    Private Shared Function Fields(ParamArray values As String()) As String
        ' For example, Fields("a", "b") gives "a" & Separator & "b" & Separator, so every value,
        ' including the last, is terminated.
        Return String.Concat(values.Select(Function(v) v & Separator))
    End Function

    <Fact>
    Public Sub StartAndCreatePstMakeTheStoreFile()
        ' The expected text shows that CreatePST asks for PST format code 2 and passes the display
        ' name through.
        Assert.StartsWith("Store: Test Store (format 2)", File.ReadAllText(storeFile))
    End Sub

    <Fact>
    Public Sub FolderCreateRecordsTheTypeCodeOfEachName()
        ' Names the writer doesn't recognise are expected to get folder type 0, while Inbox gets 6
        ' and Calendar gets 9.
        writer.FolderCreate("\\Test Store\Archive")
        Dim text = File.ReadAllText(storeFile)
        Assert.Contains("Folder: \\Test Store\Inbox (type 6)", text)
        Assert.Contains("Folder: \\Test Store\Calendar (type 9)", text)
        Assert.Contains("Folder: \\Test Store\Archive (type 0)", text)
    End Sub

    <Fact>
    Public Sub FolderCreateUnderAMissingParentThrows()
        ' The stub's path lookup finds no Missing folder and throws an ArgumentException, which
        ' the test expects to reach the caller unchanged.
        Assert.Throws(Of ArgumentException)(Sub() writer.FolderCreate("\\Test Store\Missing\Inbox"))
    End Sub

    <Fact>
    Public Sub MailSaveWritesEachMessageOfTheBatch()
        ' Body type 2 treats the body argument as a path and stores the file's text as RTFBody.
        ' Type 3 stores the argument itself as RTFBody, type 0 fills Body and type 1 fills
        ' HTMLBody.
        Dim rtf = TempFile("body.rtf", "{\rtf1 from file}")
        ' Attachments are paths joined by ";". Their sizes come from the contents, "abc" being 3
        ' bytes and "de" being 2.
        Dim attachments = TempFile("a.txt", "abc") & ";" & TempFile("b.txt", "de")
        writer.InitializeMailSave("\\Test Store\Inbox")
        For bodyType As Short = 0 To 3
            ' The folder argument is empty, yet all four items land in Inbox, so within a batch
            ' the folder given to InitializeMailSave is the one used.
            writer.MailSave("", "Subject " & bodyType, "bob@example.com", "Ann", "2026-12-02 10:30:00",
                            attachments, If(bodyType = 2, rtf, "text " & bodyType), bodyType, "cc@example.com", "bcc@example.com")
        Next
        writer.DeInitializeMailSave()
        Dim saved = Items()
        Assert.Equal(4, saved.Length)
        Assert.Equal("Item: \\Test Store\Inbox mail", saved(0)(0))
        Assert.Contains("Subject: Subject 0", saved(0))
        Assert.Contains("SenderName: Ann", saved(0))
        Assert.Contains("CC: cc@example.com", saved(0))
        Assert.Contains("BCC: bcc@example.com", saved(0))
        Assert.Contains("Body: text 0", saved(0))
        Assert.Contains("ReceivedTime: 2026-12-02 10:30:00", saved(0))
        Assert.Contains("Recipient: bob@example.com", saved(0))
        Assert.Contains("Attachment: a.txt (3 bytes)", saved(0))
        Assert.Contains("Attachment: b.txt (2 bytes)", saved(0))
        Assert.Contains("HTMLBody: text 1", saved(1))
        Assert.Contains("RTFBody: {\rtf1 from file}", saved(2))
        Assert.Contains("RTFBody: text 3", saved(3))
    End Sub

    <Fact>
    Public Sub ImportEmlSavesTheParsedMessage()
        writer.ImportEml("\\Test Store\Inbox", Eml())
        Dim saved = Items().Single()
        Assert.Contains("Subject: Imported", saved)
        Assert.Contains(saved, Function(line) line.StartsWith("Body: Imported text"))
        Assert.Contains("SentOn: 2026-12-01 09:15:00", saved)
        Assert.Contains("Recipient: bob@example.com", saved)
    End Sub

    <Fact>
    Public Sub CalendarSaveWritesTheAppointment()
        ' The test expects Body to come from the ninth argument, "agenda", rather than from the
        ' third, "first body".
        writer.CalendarSave("\\Test Store\Calendar", "Meeting", "first body", "2026-12-03 09:00:00",
                            "2026-12-03 10:00:00", "", "Room 1", "", "agenda", 0)
        Dim saved = Items().Single()
        Assert.Equal("Item: \\Test Store\Calendar appointment", saved(0))
        Assert.Contains("Body: agenda", saved)
        Assert.Contains("Start: 2026-12-03 09:00:00", saved)
        Assert.Contains("End: 2026-12-03 10:00:00", saved)
        Assert.Contains("Location: Room 1", saved)
    End Sub

    <Fact>
    Public Sub JournalWritersSaveTheirEntries()
        Dim folder = "\\Test Store\Journal"
        ' The last argument of the advanced writers picks the body kind: 1 gives HTMLBody and 2
        ' gives RTFBody taken from the text itself, not from a file.
        writer.Add_journal(folder, "plain", "Ann", "First")
        writer.Add_journal_advance(folder, "<b>html</b>", "Ann", "Second", 1)
        writer.Add_journal_advance_attachment(folder, TempFile("log.txt", "log"), "{\rtf1 x}", "Ann", "Third", 2)
        Dim saved = Items()
        Assert.All(saved, Sub(item) Assert.Equal("Item: \\Test Store\Journal journal", item(0)))
        Assert.Contains("Body: plain", saved(0))
        Assert.Contains("SenderName: Ann", saved(0))
        Assert.Contains("HTMLBody: <b>html</b>", saved(1))
        Assert.Contains("RTFBody: {\rtf1 x}", saved(2))
        Assert.Contains("Attachment: log.txt (3 bytes)", saved(2))
        Assert.Contains("Subject: Third", saved(2))
    End Sub

    <Fact>
    Public Sub NoteWritersSaveTheirNotes()
        Dim folder = "\\Test Store\Notes"
        writer.Add_notes(folder, "plain")
        writer.Add_notes_advance(folder, "<i>html</i>", 1)
        writer.Add_notes_advance_subject(folder, "{\rtf1 y}", "Titled", 2)
        Dim saved = Items()
        Assert.All(saved, Sub(item) Assert.Equal("Item: \\Test Store\Notes note", item(0)))
        Assert.Contains("Body: plain", saved(0))
        Assert.Contains("HTMLBody: <i>html</i>", saved(1))
        Assert.Contains("RTFBody: {\rtf1 y}", saved(2))
        Assert.Contains("Subject: Titled", saved(2))
    End Sub

    <Fact>
    Public Sub TaskWritersSaveTheirTasks()
        Dim folder = "\\Test Store\Tasks"
        writer.Add_task(folder, "plain", "Ann", "First")
        writer.Add_task_advance(folder, "<u>html</u>", "Ann", "Second", 1)
        ' The due date is the second argument and is written back in the same yyyy-MM-dd HH:mm:ss
        ' form. The attachment "spec" accounts for the 4 bytes.
        writer.Add_task_advance_attachment(folder, "2026-12-04 17:00:00", TempFile("spec.txt", "spec"), "{\rtf1 z}", "Ann", "Third", 2)
        Dim saved = Items()
        Assert.All(saved, Sub(item) Assert.Equal("Item: \\Test Store\Tasks task", item(0)))
        Assert.Contains("Subject: First", saved(0))
        Assert.Contains("HTMLBody: <u>html</u>", saved(1))
        Assert.Contains("DueDate: 2026-12-04 17:00:00", saved(2))
        Assert.Contains("Attachment: spec.txt (4 bytes)", saved(2))
    End Sub

    <Fact>
    Public Sub AddContactTakesFieldsInOneRunAcrossTheParameters()
        ' The six arguments form one run. Slots map in the contact's field order: 1 pic.jpg to
        ' Picture, 2 ORG-7, 3 Early Name to FullName, 4 123-45, 5 555-0100, and then the empty
        ' fourth argument adds no slot, so 555-0199 becomes slot 6, Business2TelephoneNumber.
        writer.Add_Contact("\\Test Store\Contacts", Fields("pic.jpg", "ORG-7"), Fields("Early Name", "123-45"), Fields("555-0100"), "", Fields("555-0199"), 0)
        Dim saved = Items().Single()
        Assert.Equal("Item: \\Test Store\Contacts contact", saved(0))
        Assert.Contains("Picture: pic.jpg", saved)
        Assert.Contains("OrganizationalIDNumber: ORG-7", saved)
        Assert.Contains("GovernmentIDNumber: 123-45", saved)
        Assert.Contains("TTYTDDTelephoneNumber: 555-0100", saved)
        Assert.Contains("Business2TelephoneNumber: 555-0199", saved)
    End Sub

    <Fact>
    Public Sub OutlookReleaseDropsTheSession()
        writer.OutlookRelease()
        ' Once the session is released, the next write fails with a NullReferenceException rather
        ' than with a logon error.
        Assert.Throws(Of NullReferenceException)(Sub() writer.Add_notes("\\Test Store\Notes", "late"))
    End Sub

    <Fact>
    Public Sub AttachmentListSplitSkipsEmptyAndTrailingEntries()
        Dim folder = "\\Test Store\Journal"
        ' An empty list gives no attachment line, and a trailing ";" adds no empty entry, so
        ' "one.txt;" yields exactly one attachment.
        writer.Add_journal_advance_attachment(folder, "", "none", "", "", 0)
        writer.Add_journal_advance_attachment(folder, TempFile("one.txt", "1") & ";", "one", "", "", 0)
        Dim saved = Items()
        Assert.DoesNotContain(saved(0), Function(line) line.StartsWith("Attachment:"))
        Assert.Equal({"Attachment: one.txt (1 bytes)"}, saved(1).Where(Function(line) line.StartsWith("Attachment:")))
    End Sub

    <Fact>
    Public Sub PlainWritersSkipEmptyArguments()
        ' The stub writes any String field that holds a value, even "". The expected two lines
        ' therefore show that the writer leaves Body and SenderName unset for "" and Nothing.
        writer.Add_journal("\\Test Store\Journal", "", Nothing, "Only subject")
        writer.Add_notes("\\Test Store\Notes", "")
        Dim saved = Items()
        Assert.Equal({"Item: \\Test Store\Journal journal", "Subject: Only subject"}, saved(0))
        Assert.Equal({"Item: \\Test Store\Notes note"}, saved(1))
    End Sub

    <Fact>
    Public Sub AddContactLeavesBlanksEmptyAndKeepsTheLaterFields()
        Dim blanks = Function(count As Integer) String.Concat(Enumerable.Repeat(Separator, count))
        ' The first argument fills slots 1 to 10 with Early in slot 10, and the second adds 51
        ' blanks before Late in slot 62. The test expects FirstName to hold Late, Picture to stay
        ' unset for a blank, and OrganizationalIDNumber to be set to "". With a last argument of
        ' 1, the fourth argument becomes RTFBody and no Body is written.
        writer.Add_Contact("\\Test Store\Contacts", blanks(9) & Fields("Early"), blanks(51) & Fields("Late"), "", "{\rtf1 tail}", "", 1)
        Dim saved = Items().Single()
        Assert.DoesNotContain(saved, Function(line) line.StartsWith("Picture:"))
        Assert.Contains("OrganizationalIDNumber: ", saved)
        Assert.Contains("FirstName: Late", saved)
        Assert.Contains("RTFBody: {\rtf1 tail}", saved)
        Assert.DoesNotContain(saved, Function(line) line.StartsWith("Body:"))
    End Sub

    <Fact>
    Public Sub UnparsableDateReachesTheCallerAndLeavesTheItemUnsaved()
        writer.InitializeMailSave("\\Test Store\Inbox")
        ' CDate-style parsing of "not a date" raises an InvalidCastException in both writers. The
        ' batch is left open, yet no block reaches the file.
        Assert.Throws(Of InvalidCastException)(Sub() writer.MailSave("", "s", "bob", "Ann", "not a date", "", "b", 0, "", ""))
        Assert.Throws(Of InvalidCastException)(Sub() writer.Add_task_advance_attachment("\\Test Store\Tasks", "not a date", "", "b", "", "s", 0))
        Assert.Empty(Items())
    End Sub

    <Fact>
    Public Sub ContactFieldWithoutSeparatorThrows()
        ' A value with no trailing separator makes Add_Contact throw an ArgumentException before
        ' anything is recorded.
        Assert.Throws(Of ArgumentException)(Sub() writer.Add_Contact("\\Test Store\Contacts", "no separator", "", "", "", "", 0))
        Assert.Empty(Items())
    End Sub

End Class
