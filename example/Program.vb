' Plays the COM client: makes the writer by its name, calls it late-bound as a script does, and
' prints the store file it wrote. Arguments: store file path, .eml file, attachment file.
Module Program

    Sub Main(args As String())
        Dim storePath = Path.GetFullPath(args(0)), eml = Path.GetFullPath(args(1)), attachment = Path.GetFullPath(args(2))
        Dim store = "\\Example Store\"
        Dim now = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        Dim writer = CreateObject("PstMailParser.PstMailWriter")

        writer.OutlookStart()
        writer.CreatePST(storePath, "Example Store")
        For Each folder In {"Inbox", "Calendar", "Contacts", "Journal", "Notes", "Tasks"}
            writer.FolderCreate(store & folder)
        Next

        writer.InitializeMailSave(store & "Inbox")
        writer.MailSave(store & "Inbox", "Hello", "bob@example.com", "Ann", now, attachment, "Mail body", 0, "cc@example.com", "")
        writer.DeInitializeMailSave()
        writer.ImportEml(store & "Inbox", eml)
        writer.CalendarSave(store & "Calendar", "Review", "", now, now, "", "Room 1", "", "Agenda", 0)
        writer.Add_journal(store & "Journal", "Called Ann", "Bob", "Phone call")
        writer.Add_notes(store & "Notes", "Buy milk")
        writer.Add_task(store & "Tasks", "Write report", "Bob", "Report")
        Dim separator = "//||\//||\"
        writer.Add_Contact(store & "Contacts", "photo.jpg" & separator & "ID-1" & separator, "", "", "", "", 0)
        writer.OutlookRelease()

        Console.Write(File.ReadAllText(storePath))
    End Sub

End Module
