' Stand-in for Redemption's RDO items, a commercial COM library that is not to be had here. An item
' holds what is set on it until Save writes it into its store file under its folder's path: its
' kind, then a "Name: value" line for each property that holds a value, its recipients and its
' attachments. Import reads an RFC 822 file with MimeKit.
Imports MimeKit

Namespace Redemption

    Public Enum rdoSaveAsType
        olRFC822
    End Enum

    Public Class RDOMail
        Private ReadOnly folder As RDOFolder
        Private ReadOnly kind As String

        Public Sent, UnRead As Boolean
        Public Subject, SenderName, CC, BCC, Body, HTMLBody, RTFBody As String
        Public SentOn, ReceivedTime As Date
        Public ReadOnly Recipients As New RDORecipients()
        Public ReadOnly Attachments As New RDOAttachments()

        Friend Sub New(Folder As RDOFolder, Kind As String)
            Me.folder = Folder
            Me.kind = Kind
        End Sub

        ''' <summary>
        ''' Type is ignored and the file is always parsed as RFC 822 with MimeKit, while
        ''' Redemption's Import reads the file in whatever format Type names, such as MSG.
        ''' </summary>
        Public Sub Import(Path As String, Type As rdoSaveAsType)
            Dim message = MimeMessage.Load(Path)
            Subject = message.Subject
            SenderName = message.From.Mailboxes.Select(Function(m) If(m.Name = "", m.Address, m.Name)).FirstOrDefault()
            For Each mailbox In message.GetRecipients()
                Recipients.Add(mailbox.ToString())
            Next
            SentOn = message.Date.DateTime
            ReceivedTime = SentOn
            Body = message.TextBody
            HTMLBody = message.HtmlBody
            For Each part In message.Attachments.OfType(Of MimePart)()
                Using content As New MemoryStream()
                    part.Content.DecodeTo(content)
                    Attachments.Add(part.FileName, content.Length)
                End Using
            Next
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String) From {"Item: " & folder.Path & " " & kind}
            For Each field In Me.GetType().GetFields()
                Dim value = field.GetValue(Me)
                If TypeOf value Is Date Then value = If(value = Date.MinValue, Nothing, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"))
                If TypeOf value Is String OrElse TypeOf value Is Boolean AndAlso value Then
                    lines.Add(field.Name & ": " & value.ToString().Replace(vbCr, "\r").Replace(vbLf, "\n"))
                End If
            Next
            lines.AddRange(Recipients.Names.Select(Function(n) "Recipient: " & n))
            lines.AddRange(Attachments.Files)
            lines.Add("")
            folder.Store.Record(lines)
        End Sub
    End Class

    Public Class RDORecipients
        Friend ReadOnly Names As New List(Of String)

        ''' <summary>
        ''' Returns the name string itself, whereas Redemption's Recipients.Add returns an
        ''' RDORecipient object for the new entry.
        ''' </summary>
        Public Function Add(Name As String) As String
            Names.Add(Name)
            Return Name
        End Function
    End Class

    Public Class RDOAttachments
        Friend ReadOnly Files As New List(Of String)

        Public Sub Add(Source As String)
            Add(System.IO.Path.GetFileName(Source), File.ReadAllBytes(Source).Length)
        End Sub

        Friend Sub Add(FileName As String, Size As Long)
            Files.Add("Attachment: " & FileName & " (" & Size & " bytes)")
        End Sub
    End Class

    Public Class RDOAppointmentItem
        Inherits RDOMail
        Public Start, [End] As Date
        Public Location As String

        Friend Sub New(Folder As RDOFolder)
            MyBase.New(Folder, "appointment")
        End Sub
    End Class

    Public Class RDOTaskItem
        Inherits RDOMail
        Public DueDate As Date

        Friend Sub New(Folder As RDOFolder)
            MyBase.New(Folder, "task")
        End Sub
    End Class

    Public Class RDOContactItem
        Inherits RDOMail
        Public Picture, OrganizationalIDNumber, FullName, GovernmentIDNumber, TTYTDDTelephoneNumber,
            Business2TelephoneNumber, RadioTelephoneNumber, TelexNumber, Mileage, FirstName, MiddleName,
            LastName, BusinessAddress, Home2TelephoneNumber, Department, CarTelephoneNumber,
            BusinessAddressPostalCode, BusinessAddressStreet, BusinessAddressState, BusinessAddressCountry,
            BusinessAddressCity, CallbackTelephoneNumber, OtherAddressPostalCode, OtherTelephoneNumber,
            OtherAddressStreet, OtherAddressState, OtherAddressCountry, OtherAddressCity, HomeAddressState,
            HomeAddressStreet, HomeAddressPostalCode, HomeAddressCountry, BusinessHomePage, PersonalHomePage,
            NickName, ManagerName, InternetFreeBusyAddress, HomeAddressCity, CompanyMainTelephoneNumber,
            Spouse, Profession, AssistantName, AssistantTelephoneNumber, ISDNNumber, PagerNumber,
            OfficeLocation, HomeFaxNumber, Language, BusinessTelephoneNumber, BusinessFaxNumber, HomeAddress,
            Hobby, CustomerID, Suffix, Email1Address, CompanyName, JobTitle, HomeTelephoneNumber,
            MobileTelephoneNumber As String

        Friend Sub New(Folder As RDOFolder)
            MyBase.New(Folder, "contact")
        End Sub
    End Class

End Namespace
