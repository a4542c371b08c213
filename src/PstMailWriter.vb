' Writes Outlook items into a personal folder file through one Redemption RDO session held by the
' class. A COM client first calls OutlookStart to log the session on, then CreatePST to add the
' file as a store and FolderCreate for each folder path. Every item writer except MailSave looks
' up its target folder by path on each call; MailSave writes into the folder cached by
' InitializeMailSave. Each writer adds a new item, sets its subject, body in the chosen format,
' sender, dates and attachments, and saves it. DeInitializeMailSave and OutlookRelease drop the
' cached folder and the session.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports Redemption
Imports PstMailParser.Namespace1

''' <summary>
''' AutoDual makes the runtime generate a dual COM interface from the public members, so script
''' clients can call them by name and compiled clients can call them through the vtable. Reordering
''' or removing public members changes that interface.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class PstMailWriter

    ''' <summary>
    ''' Session shared by every method. It stays Nothing until OutlookStart assigns it, and any
    ''' writer called before that fails on a null reference.
    ''' </summary>
    Dim rdoSession As RDOSession
    ''' <summary>
    ''' Target folder for MailSave. Only InitializeMailSave sets it, and DeInitializeMailSave clears
    ''' it.
    ''' </summary>
    Dim dmail As RDOFolder

#Region "global variables"

    ''' <summary>
    ''' Path last passed to InitializeMailSave; it is written there and read nowhere else in the
    ''' class.
    ''' </summary>
    Dim rfolder As String
    ''' <summary>
    ''' COM clients create the class through this public parameterless constructor. It sets no
    ''' state, so a new instance still needs OutlookStart.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "outlook start"
    ''' <summary>
    ''' Points the Redemption loader at its 64-bit and 32-bit DLLs, creates a session and logs it
    ''' on; the loader picks the file that matches the bitness of the hosting process. Any failure
    ''' is only shown as a message box and is not passed back to the caller.
    ''' </summary>
    Function OutlookStart()
        Try

            ' The 64-bit DLL is looked for in the Windows system directory returned here.
            Dim DllDir = System.Environment.SystemDirectory

            RedemptionLoader.DllLocation64Bit = DllDir + "\\Redemption64.dll" '<- change this, if needed
            RedemptionLoader.DllLocation32Bit = "c:\\Redemption.dll"
            rdoSession = RedemptionLoader.new_RDOSession()


            ' Logon must come before any store or folder call, since every other method reaches
            ' the data only through this session.
            rdoSession.Logon()

        Catch ex As Exception
            MsgBox("error")
        End Try
    End Function
#End Region


#Region "create PST"
    ''' <summary>
    ''' Adds the file at PstPath to the logged-on session as a new store named PstDisplayName. The
    ''' store object is released at once, and later calls reach its folders by path through
    ''' GetFolderFromPath. Errors are only shown as a message box.
    ''' </summary>
    Public Function CreatePST(ByRef PstPath As String, ByRef PstDisplayName As String) As String
        Dim Store As Object

        Try
            Store = rdoSession.Stores.AddPSTStore(PstPath, 2, PstDisplayName)
            Store = Nothing

        Catch ex As Exception
            Store = Nothing
            MsgBox("error")
        End Try
    End Function
#End Region

#Region "create folder"
    ''' <summary>
    ''' Creates the last segment of a backslash path as a folder under the folder named by the rest
    ''' of the path, choosing the folder type code from the segment's name.
    ''' </summary>
    Public Function FolderCreate(ByRef FolderPath As String) As String
        Dim ipos As Int16
        Dim fname As String
        Dim sFldrName As String
        Dim Folder As Object
        ' Splits at the last backslash. For "\\My Store\Inbox", ipos is 11, fname becomes "\\My
        ' Store" and sFldrName becomes "Inbox". A nested path therefore creates only its last
        ' level, and the parent must already exist.
        ipos = InStrRev(FolderPath, "\")
        If ipos <> 0 Then
            fname = Mid(FolderPath, 1, ipos - 1)
            sFldrName = Mid(FolderPath, ipos + 1)
        End If

        Dim root_folder As Object = rdoSession.GetFolderFromPath(fname)

        ' Each listed folder name maps to its own type code and is matched case-sensitively. Any
        ' other name falls to the final branch with 0. Every branch swallows exceptions from Add,
        ' so a failed creation returns with no sign to the caller.
        If sFldrName = "Inbox" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 6)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Calendar" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 9)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Contacts" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 10)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Journal" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 11)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Junk E-mail" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 23)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Notes" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 12)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Tasks" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 13)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try

        ElseIf sFldrName = "Sent Items" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 5)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Outbox" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 4)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Drafts" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 16)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Sync Issues" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 20)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Conflicts" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 19)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Local Failures" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 21)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        ElseIf sFldrName = "Server Failures" Then
            Try
                Folder = root_folder.Folders.Add(sFldrName, 22)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        Else
            Try
                Folder = root_folder.Folders.Add(sFldrName, 0)
                Folder = Nothing
            Catch ex As Exception
                Folder = Nothing
            End Try
        End If

        ' Releases the parent folder reference; each branch has already dropped the new folder.
        root_folder = Nothing
    End Function

#End Region

#Region "email save"

    ''' <summary>
    ''' Writes one message into the folder cached by InitializeMailSave, which must have been called
    ''' first or dmail is Nothing. It sets the sender name, subject, CC, BCC, body, recipient,
    ''' attachments and dates, then saves the item.
    ''' </summary>
    Public Function MailSave(ByRef FolderPath As String, ByRef sSubject As String, _
                        ByRef sReceipentsName As String, ByRef sFromUserName As String, _
                        ByRef sRecivedTime As String, ByRef sAttachment As String, _
                        ByRef sBody As String, ByRef sBodyType As Int16, _
                        ByRef sCCName As String, ByRef sBCCName As String) As String

        Dim sLoad As String
        Dim ipos As Int16
        Dim lenAttachment As Int16
        Dim nSemicolon As Int16
        Dim nFileNum As Object
        Dim nLen As Object

        Dim Message As Redemption.RDOMail
        Dim recip As Object

        ' Nothing in this method catches exceptions, so an error here or below reaches the COM
        ' caller.
        Message = dmail.Items.Add(0)

        Message.Sent = True
        Message.UnRead = True
        Message.SenderName = sFromUserName
        Message.Subject = sSubject
        Message.CC = sCCName
        Message.BCC = sBCCName
        ' sBodyType selects the body format: 0 is plain text, 1 is HTML, 2 reads RTF from the file
        ' named by sBody, and any other value treats sBody as RTF text.
        If sBodyType = 0 Then
            Message.Body = sBody
        ElseIf sBodyType = 1 Then
            Message.HTMLBody = sBody
        ElseIf sBodyType = 2 Then
            ' Reads the whole file in binary mode. Space pre-sizes the string to the file length,
            ' and FileGet fills exactly that many characters, so the RTF arrives unchanged.
            nFileNum = FreeFile()
            FileOpen(nFileNum, sBody, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            nLen = LOF(nFileNum)
            sLoad = Space(nLen)
            FileGet(nFileNum, sLoad)
            FileClose(nFileNum)
            Message.RTFBody = sLoad
        Else
            Message.RTFBody = sBody
        End If

        ' Adds a single recipient entry built from the whole sReceipentsName string.
        recip = Message.Recipients.Add(sReceipentsName)

        '************************************************** multiple attachment addin
        Dim sAttach As Object
        ' Splits the semicolon list. For "a.txt;b.pdf" (length 11), the first pass finds ';' at 6,
        ' adds "a.txt" and moves ipos to 7. The second pass finds no ';', adds "b.pdf" from 7 and
        ' sets ipos to 11, which ends the loop. An empty list adds nothing, a trailing ';' adds no
        ' extra entry, and a one-character list never enters the loop because ipos must be below
        ' the length.
        ipos = 1
        lenAttachment = Len(sAttachment)
        While ipos < lenAttachment
            nSemicolon = InStr(ipos, sAttachment, ";")
            If nSemicolon <> 0 Then
                sAttach = Mid(sAttachment, ipos, nSemicolon - ipos)
                ipos = nSemicolon + 1
                Message.Attachments.Add(sAttach)
            Else
                sAttach = Mid(sAttachment, ipos)
                ipos = lenAttachment
                Message.Attachments.Add(sAttach)
            End If
        End While

        ' SentOn and ReceivedTime both get the same string, converted to a date by VB's implicit
        ' conversion. The string must parse in the current culture, and an unparsable value throws
        ' before Save.
        Message.SentOn = sRecivedTime
        Message.ReceivedTime = sRecivedTime


        ' The item is committed to the store only here, so an exception above leaves it unsaved.
        Message.Save()

        recip = Nothing
        Message = Nothing


    End Function

#End Region

#Region "error mail save"

    ''' <summary>
    ''' Looks up the folder that MailSave writes to and keeps it in dmail, so a batch of messages
    ''' reuses one folder object. On failure, dmail is cleared and the error is shown as a message
    ''' box, and MailSave then has no folder to write into.
    ''' </summary>
    Public Function InitializeMailSave(ByRef FolderPath As String) As String


        Try
            rfolder = FolderPath
            dmail = rdoSession.GetFolderFromPath(rfolder)
        Catch ex As Exception
            dmail = Nothing
            MsgBox("error")
        End Try


    End Function

    ''' <summary>
    ''' Drops the cached folder; MailSave cannot be used again until InitializeMailSave runs.
    ''' </summary>
    Public Function DeInitializeMailSave() As String
        Try
            dmail = Nothing
        Catch ex As Exception
            MsgBox("error")
        End Try


    End Function

#End Region

#Region "import eml"
    ''' <summary>
    ''' Adds a new item to the folder at FolderPath, fills it from the EML file through an RFC 822
    ''' import, then saves it. Unlike MailSave, it looks the folder up on each call and catches
    ''' errors, showing them as a message box.
    ''' </summary>
    Public Function ImportEml(ByRef FolderPath As String, ByRef sEmlPath As String) As String

        Try
            Dim root_folder As RDOFolder
            root_folder = rdoSession.GetFolderFromPath(FolderPath)
            Dim Message As Redemption.RDOMail
            Message = root_folder.Items.Add(0)
            Message.Sent = True
            Message.UnRead = True
            'import eml file                               
            Message.Import(sEmlPath, Redemption.rdoSaveAsType.olRFC822)
            Message.Save()
            Message = Nothing
            root_folder = Nothing
        Catch ex As Exception
            MsgBox("error")
        End Try

    End Function

#End Region

#Region "calendar save"
    ''' <summary>
    ''' Adds a new item to the folder at FolderName, sets subject, times, location and body, then
    ''' saves it. The folder is looked up on every call, and errors are not caught.
    ''' </summary>
    Public Function CalendarSave(ByRef FolderName As String, ByRef sCalSubject As String, _
                                ByRef sCalBody As String, ByRef sStartTime As String, _
                                ByRef sEndTime As String, ByRef sContact As String, _
                                ByRef sLocation As String, ByRef sGMT As String, _
                                ByRef sBody As String, ByRef sBodyType As Int16) As String
        Dim Appointment As Object

        Appointment = rdoSession.GetFolderFromPath(FolderName).Items.Add(1)

        Appointment.UnRead = True
        Appointment.Subject = sCalSubject
        ' sCalBody is written here, and when sBodyType is 0 sBody replaces it below.
        Appointment.body = sCalBody

        ' Start and End receive strings that are converted when assigned through late binding, so
        ' they must be in a form that conversion accepts.
        Appointment.Start = sStartTime
        Appointment.End = sEndTime
        Appointment.Location = sLocation
        ' Any sBodyType other than 0 or 1 stores sBody as RTF.
        If sBodyType = 0 Then
            Appointment.body = sBody
        ElseIf sBodyType = 1 Then
            Appointment.HTMLBody = sBody
        Else
            Appointment.RTFBody = sBody
        End If
        Appointment.Save()

        Appointment = Nothing


    End Function

#End Region

#Region "journal save"
    ''' <summary>
    ''' Adds a new item to the folder at FolderName. Body, sender name and subject are copied only
    ''' when each is non-empty, so an empty argument leaves the item's default in place.
    ''' </summary>
    Public Function Add_journal(ByRef FolderName As String, ByRef body As String, ByRef common_name As String, ByRef proc_subject As String) As String

        Dim Contact As Object
        Dim flag1 As Int16
        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(4)

        ' Len returns 0 for Nothing as well as for an empty string, so null arguments from COM
        ' clients are skipped the same way.
        flag1 = Len(body)
        If flag1 <> 0 Then
            Contact.body = body
        End If

        flag1 = Len(common_name)
        If flag1 <> 0 Then
            Contact.SenderName = common_name
        End If

        flag1 = Len(proc_subject)
        If flag1 <> 0 Then
            Contact.Subject = proc_subject
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Same as Add_journal, except the body is always written, even when empty, in the format
    ''' chosen by sBodyType: 0 plain, 1 HTML, other RTF.
    ''' </summary>
    Public Function Add_journal_advance(ByRef FolderName As String, ByRef body As String, ByRef common_name As String, ByRef proc_subject As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object
        Dim flag1 As Int16
        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(4)
        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If


        flag1 = Len(common_name)
        If flag1 <> 0 Then
            Contact.SenderName = common_name
        End If

        flag1 = Len(proc_subject)
        If flag1 <> 0 Then
            Contact.Subject = proc_subject
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Extends Add_journal_advance with a semicolon-separated attachment list, parsed as in
    ''' MailSave; the subject is set after the attachments.
    ''' </summary>
    Public Function Add_journal_advance_attachment(ByRef FolderName As String, ByRef sAttachment As String, ByRef body As String, ByRef common_name As String, ByRef proc_subject As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object
        Dim flag1 As Int16


        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(4)
        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If

        flag1 = Len(common_name)
        If flag1 <> 0 Then
            Contact.SenderName = common_name
        End If
        '************************************************** multiple attachment addin
        Dim sAttach As Object
        Dim ipos As Int16
        Dim lenAttachment As Int16
        Dim nSemicolon As Int16
        ipos = 1
        lenAttachment = Len(sAttachment)
        ' Same split as MailSave: each segment before a ';', and the remainder after the last one,
        ' becomes one attachment.
        While ipos < lenAttachment
            nSemicolon = InStr(ipos, sAttachment, ";")
            If nSemicolon <> 0 Then
                sAttach = Mid(sAttachment, ipos, nSemicolon - ipos)
                ipos = nSemicolon + 1
                Contact.Attachments.Add(sAttach)
            Else
                sAttach = Mid(sAttachment, ipos)
                ipos = lenAttachment
                Contact.Attachments.Add(sAttach)
            End If
        End While

        flag1 = Len(proc_subject)
        If flag1 <> 0 Then
            Contact.Subject = proc_subject
        End If

        Contact.Save()
        Contact = Nothing
    End Function

#End Region

#Region "note save"

    ''' <summary>
    ''' Adds a new item to the folder at FolderName holding only a plain body, which is set only
    ''' when non-empty.
    ''' </summary>
    Public Function Add_notes(ByRef FolderName As String, ByRef body As String) As String

        Dim Contact As Object
        Dim flag1 As Int16

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(5)

        flag1 = Len(body)
        If flag1 <> 0 Then
            Contact.body = body
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Like Add_notes, except the body is always written in the format chosen by sBodyType.
    ''' </summary>
    Public Function Add_notes_advance(ByRef FolderName As String, ByRef body As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(5)
        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Like Add_notes_advance, and also sets the subject when SubjectName is non-empty, before the
    ''' body is written.
    ''' </summary>
    Public Function Add_notes_advance_subject(ByRef FolderName As String, ByRef body As String, ByRef SubjectName As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object
        Dim flag1 As Int16

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(5)

        flag1 = Len(SubjectName)
        If (flag1 <> 0) Then
            Contact.Subject = SubjectName
        End If

        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If

        Contact.Save()
        Contact = Nothing
    End Function

#End Region

#Region "task save"
    ''' <summary>
    ''' Adds a new item to the folder at FolderName, setting body, sender name and subject each only
    ''' when non-empty.
    ''' </summary>
    Public Function Add_task(ByRef FolderName As String, ByRef body As String, ByRef SenderName As String, ByRef SubjectName As String) As String

        Dim Contact As Object
        Dim flag1 As Int16

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(3)

        flag1 = Len(body)
        If flag1 <> 0 Then
            Contact.body = body
        End If

        flag1 = Len(SenderName)
        If (flag1 <> 0) Then
            Contact.SenderName = SenderName
        End If

        flag1 = Len(SubjectName)
        If (flag1 <> 0) Then
            Contact.Subject = SubjectName
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Like Add_task, except the body is always written in the format chosen by sBodyType: 0 plain,
    ''' 1 HTML, other RTF.
    ''' </summary>
    Public Function Add_task_advance(ByRef FolderName As String, ByRef body As String, ByRef SenderName As String, ByRef SubjectName As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object
        Dim flag1 As Int16

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(3)
        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If


        flag1 = Len(SenderName)
        If (flag1 <> 0) Then
            Contact.SenderName = SenderName
        End If

        flag1 = Len(SubjectName)
        If (flag1 <> 0) Then
            Contact.Subject = SubjectName
        End If

        Contact.Save()
        Contact = Nothing
    End Function

    ''' <summary>
    ''' Like Add_task_advance, plus a semicolon-separated attachment list parsed as in MailSave and
    ''' a due date taken from sRecivedTime.
    ''' </summary>
    Public Function Add_task_advance_attachment(ByRef FolderName As String, ByRef sRecivedTime As String, ByRef sAttachment As String, ByRef body As String, ByRef SenderName As String, ByRef SubjectName As String, ByRef sBodyType As Int16) As String

        Dim Contact As Object
        Dim flag1 As Int16

        Contact = rdoSession.GetFolderFromPath(FolderName).Items.Add(3)
        If sBodyType = 0 Then
            Contact.body = body
        ElseIf sBodyType = 1 Then
            Contact.HTMLBody = body
        Else
            Contact.RTFBody = body
        End If

        '************************************************** multiple attachment addin
        Dim sAttach As Object
        Dim ipos As Int16
        Dim lenAttachment As Int16
        Dim nSemicolon As Int16
        ipos = 1
        lenAttachment = Len(sAttachment)
        While ipos < lenAttachment
            nSemicolon = InStr(ipos, sAttachment, ";")
            If nSemicolon <> 0 Then
                sAttach = Mid(sAttachment, ipos, nSemicolon - ipos)
                ipos = nSemicolon + 1
                Contact.Attachments.Add(sAttach)
            Else
                sAttach = Mid(sAttachment, ipos)
                ipos = lenAttachment
                Contact.Attachments.Add(sAttach)
            End If
        End While

        ' The string is converted on assignment through late binding; an unparsable value throws
        ' before Save, leaving the item unsaved.
        Contact.DueDate = sRecivedTime

        flag1 = Len(SenderName)
        If (flag1 <> 0) Then
            Contact.SenderName = SenderName
        End If

        flag1 = Len(SubjectName)
        If (flag1 <> 0) Then
            Contact.Subject = SubjectName
        End If

        Contact.Save()
        Contact = Nothing
    End Function

#End Region

#Region "add contact"

    ''' <summary>
    ''' Builds a contact from up to five strings of fields, each field ended by the ten-character
    ''' separator st. Fields from all five strings go into ablist as one running sequence, so a
    ''' field's overall position, not the parameter that carries it, decides which contact property
    ''' it lands in. The parameters are ByRef and the loops cut them down, so the caller's strings
    ''' are consumed.
    ''' </summary>
    Public Function Add_Contact(ByRef FolderName As String, ByRef param1 As String, _
                                    ByRef param2 As String, ByRef param3 As String, _
                                    ByRef param4 As String, ByRef param5 As String, _
                                    ByRef sBodyType As Int16) As String


        ' Indexes run from 0 to 75. Slots the input never reaches stay Nothing and are still
        ' assigned below.
        Dim ablist(75) As String
        Dim llen1 As Integer
        Dim lpos1 As Integer
        Dim cnt As Integer
        Dim Content As Object
        ' The separator is ten characters long, and the offsets 10 and 11 in the loops depend on
        ' that length.
        Dim st As String = "//||\//||\"
        Dim final As String
        Dim final1 As String

        Content = rdoSession.GetFolderFromPath(FolderName).Items.Add("IPM.Contact")


        ' Worked case: param1 = "a" & st & st & "b" & st. First pass: st starts at 2, so "a" goes
        ' to ablist(0) and param1 keeps the text from position 12. Second pass: the string starts
        ' with st, so ablist(1) = "" and the first ten characters are cut. Third pass stores
        ' "b" in ablist(2); cnt ends at 3, and the next loop continues from there.
        cnt = 0
        Do While Len(param1) <> 0
            llen1 = Len(param1)
            lpos1 = InStr(param1, st)
            final1 = Mid(param1, 1, 10)
            If final1 = st Then
                param1 = Mid(param1, 11, llen1)
                ablist(cnt) = ""
            Else
                ' Every field must end with st. With no separator left, lpos1 is 0 and Mid gets a
                ' negative length, which throws.
                final = Mid(param1, 1, lpos1 - 1)
                param1 = Mid(param1, lpos1 + 10, llen1)
                ablist(cnt) = final

            End If
            cnt = cnt + 1
        Loop

        Do While Len(param2) <> 0
            llen1 = Len(param2)
            lpos1 = InStr(param2, st)
            final1 = Mid(param2, 1, 10)
            If final1 = st Then
                param2 = Mid(param2, 11, llen1)
                ablist(cnt) = ""
            Else
                final = Mid(param2, 1, lpos1 - 1)
                param2 = Mid(param2, lpos1 + 10, llen1)
                ablist(cnt) = final
            End If
            cnt = cnt + 1
        Loop

        Do While Len(param3) <> 0
            llen1 = Len(param3)
            lpos1 = InStr(param3, st)
            final1 = Mid(param3, 1, 10)
            If final1 = st Then
                param3 = Mid(param3, 11, llen1)
                ablist(cnt) = ""
            Else
                final = Mid(param3, 1, lpos1 - 1)
                param3 = Mid(param3, lpos1 + 10, llen1)
                ablist(cnt) = final

            End If
            cnt = cnt + 1
        Loop

        ' Unlike the other loops, this one allows param4 to end with text that has no separator.
        ' That tail is not stored in ablist; it stays in param4 and the loop exits. It is later
        ' used as the RTF body when sBodyType is 1.
        Do While Len(param4) <> 0
            llen1 = Len(param4)
            lpos1 = InStr(param4, st)
            final1 = Mid(param4, 1, 10)
            If final1 = st Then
                param4 = Mid(param4, 11, llen1)
                ablist(cnt) = ""
            Else
                If lpos1 = 0 Then
                    final = param4
                    Exit Do
                Else
                    final = Mid(param4, 1, lpos1 - 1)
                    param4 = Mid(param4, lpos1 + 10, llen1)
                    ablist(cnt) = final
                End If
            End If
            cnt = cnt + 1
        Loop

        Do While Len(param5) <> 0
            llen1 = Len(param5)
            lpos1 = InStr(param5, st)
            final1 = Mid(param5, 1, 10)
            If final1 = st Then
                param5 = Mid(param5, 11, llen1)
                ablist(cnt) = ""
            Else
                final = Mid(param5, 1, lpos1 - 1)
                param5 = Mid(param5, lpos1 + 10, llen1)
                ablist(cnt) = final
            End If
            cnt = cnt + 1
        Loop

        ' An empty field is stored as "". Only index 0 is skipped when empty; every other field is
        ' assigned as parsed, empty ones included.
        If ablist(0) = "" Then
        Else
            With Content
                .Picture = ablist(0)
            End With
        End If

        ' Indexes 2 and 9 to 11 are written here and written again below from indexes 66 and 61 to
        ' 63, so the later fields are the ones the saved contact keeps.
        With Content
            .OrganizationalIDNumber = ablist(1)
            .FullName = ablist(2)             'Full Name
            .GovernmentIDNumber = ablist(3)                     'SSN No
            .TTYTDDTelephoneNumber = ablist(4)
            .Business2TelephoneNumber = ablist(5)         'Business2'
            .RadioTelephoneNumber = ablist(6)
            .TelexNumber = ablist(7)
            .Mileage = ablist(8)
            .FirstName = ablist(9)  'First name
            .MiddleName = ablist(10)  'Middle name
            .LastName = ablist(11)  'Last name
            .BusinessAddress = ablist(12) 'street business
            .Home2TelephoneNumber = ablist(13)   'phone2home
            .Department = ablist(14)
            .CarTelephoneNumber = ablist(15)   'car
            .BusinessAddressPostalCode = ablist(16)   'business-zip
            .BusinessAddressStreet = ablist(17) 'business-street
            .BusinessAddressState = ablist(18) 'business-state
            .BusinessAddressCountry = ablist(19) 'business-country
            .BusinessAddressCity = ablist(20) 'business-city
            .CallbackTelephoneNumber = ablist(21)
            .OtherAddressPostalCode = ablist(22)
            .OtherTelephoneNumber = ablist(23)     'other'
            .OtherAddressStreet = ablist(24) 'street other
            .OtherAddressState = ablist(25)
            .OtherAddressCountry = ablist(26)
            .OtherAddressCity = ablist(27)
            .HomeAddressState = ablist(28)
            .HomeAddressStreet = ablist(29) 'street home
            .HomeAddressPostalCode = ablist(30) 'street zip
            .HomeAddressCountry = ablist(31)
            .BusinessHomePage = ablist(32)
            .PersonalHomePage = ablist(33)
            .NickName = ablist(34)

            .ManagerName = ablist(35)
            .InternetFreeBusyAddress = ablist(36)
            .HomeAddressCity = ablist(37)
            .CompanyMainTelephoneNumber = ablist(38)           'company phone'  'string'
            .Spouse = ablist(39)
            .Profession = ablist(40)
            .AssistantName = ablist(41)                      'assistant name' 
            .AssistantTelephoneNumber = ablist(42)

            'Phone

            .ISDNNumber = ablist(43)
            .PagerNumber = ablist(44)                    'pager not decided(string or number)'

            .OfficeLocation = ablist(45)
            .HomeFaxNumber = ablist(46)
            .Language = ablist(47)
            .BusinessTelephoneNumber = ablist(48)
            .BusinessFaxNumber = ablist(49)
            ' With sBodyType 1, the unseparated tail left in param4 becomes the RTF body. Otherwise
            ' Body is set from ablist(50), with 0 after a first value from ablist(11).
            If sBodyType = 1 Then
                .RTFBody = param4
            End If
            If sBodyType = 0 Then
                .Body = ablist(11)
            End If

            If sBodyType <> 1 Then
                .Body = ablist(50)            'notes
            End If
            ' BusinessAddress was already set from index 12; this later value from index 51 is the
            ' one kept.
            .BusinessAddress = ablist(51)
            .HomeAddress = ablist(52)
            .Hobby = ablist(53)
            .CustomerID = ablist(55)
            .Subject = ablist(56)

            .Suffix = ablist(57)
            .Email1Address = ablist(58)
            .CompanyName = ablist(59)
            .JobTitle = ablist(60)
            .FirstName = ablist(61)
            .MiddleName = ablist(62)
            .LastName = ablist(63)
            .HomeTelephoneNumber = ablist(64)
            .MobileTelephoneNumber = ablist(65)
            .FullName = ablist(66)        'name

            ' Save commits the contact. Exceptions from the parsing or property assignments above
            ' reach the caller uncaught, and the contact is then never saved.
            .Save()
        End With

    End Function

#End Region

#Region "COM Release"
    ''' <summary>
    ''' Drops the session reference; any method that uses rdoSession needs OutlookStart to run again
    ''' afterwards.
    ''' </summary>
    Function OutlookRelease()
        rdoSession = Nothing
    End Function
#End Region

End Class
