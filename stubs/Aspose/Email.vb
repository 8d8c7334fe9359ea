' Stands in for Aspose.Email (MailMessage, MailAddress, save options) and Aspose.Email.Mapi (MapiMessage, recipients, attachments): .msg read with MsgReader and written with MsgKit, .eml read and written with MimeKit.
Imports MsgKit.Enums

Namespace Aspose.Email

    <Flags>
    Public Enum HtmlFormatOptions
        None = 0
        WriteHeader = 1
        WriteOutlineAttachments = 2
        WriteCompleteEmailAddress = 4
        WriteCompleteToEmailAddress = 8
        WriteCompleteFromEmailAddress = 16
        WriteCompleteCcEmailAddress = 32
        WriteCompleteBccEmailAddress = 64
        DisplayAsOutlook = 128
    End Enum

    Public Enum MailMessageSaveType
        EmlFormat
        OutlookMessageFormat
        OutlookMessageFormatUnicode
        HtmlFormat
        MHtmlFormat
    End Enum

    Public Class SaveOptions
        Public Property MailMessageSaveType As MailMessageSaveType
        Public Shared ReadOnly Property DefaultEml As EmlSaveOptions
            Get
                Return New EmlSaveOptions(MailMessageSaveType.EmlFormat)
            End Get
        End Property
        Public Shared ReadOnly Property DefaultMsgUnicode As MsgSaveOptions
            Get
                Return New MsgSaveOptions(MailMessageSaveType.OutlookMessageFormatUnicode)
            End Get
        End Property
    End Class

    Public Class EmlSaveOptions
        Inherits SaveOptions
        Public Sub New(saveType As MailMessageSaveType)
            MailMessageSaveType = saveType
        End Sub
    End Class

    Public Class MsgSaveOptions
        Inherits SaveOptions
        Public Property PreserveOriginalDates As Boolean
        Public Sub New(saveType As MailMessageSaveType)
            MailMessageSaveType = saveType
        End Sub
    End Class

    Public Class HtmlSaveOptions
        Inherits SaveOptions
        Public Property HtmlFormatOptions As HtmlFormatOptions
        Public Sub New()
            MailMessageSaveType = MailMessageSaveType.HtmlFormat
        End Sub
    End Class

    ''' <summary>An address with a display name. OriginalAddressString is the address as the message gave it (an Exchange X.500 address stays so).</summary>
    Public Class MailAddress
        Public Property DisplayName As String
        Public Property Address As String
        Public Property OriginalAddressString As String

        Public Sub New(address As String)
            Me.New(address, Nothing)
        End Sub

        Public Sub New(address As String, displayName As String)
            OriginalAddressString = address
            Me.Address = address
            Me.DisplayName = displayName
            Dim oBox As MimeKit.MailboxAddress = Nothing
            If Not String.IsNullOrEmpty(address) AndAlso address.Contains("@") AndAlso MimeKit.MailboxAddress.TryParse(address, oBox) Then
                Me.Address = oBox.Address
                If String.IsNullOrEmpty(displayName) Then Me.DisplayName = oBox.Name
            End If
            If Me.DisplayName Is Nothing Then Me.DisplayName = String.Empty
        End Sub

        ''' <summary>The part of the address before '@'.</summary>
        Public ReadOnly Property User As String
            Get
                If String.IsNullOrEmpty(Address) Then Return String.Empty
                Dim i As Integer = Address.IndexOf("@"c)
                Return If(i < 0, Address, Address.Substring(0, i))
            End Get
        End Property

        Public Shared Widening Operator CType(address As String) As MailAddress
            Return New MailAddress(address)
        End Operator

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(DisplayName) Then Return Address
            Return """" & DisplayName & """ <" & Address & ">"
        End Function

        Friend Function ToMailbox() As MimeKit.MailboxAddress
            Return New MimeKit.MailboxAddress(If(DisplayName, String.Empty), If(Address, String.Empty))
        End Function
    End Class

    Public Class MailAddressCollection
        Inherits List(Of MailAddress)
        Public Overloads Sub Add(address As String)
            MyBase.Add(New MailAddress(address))
        End Sub
        Public Overrides Function ToString() As String
            Return String.Join("; ", Me.Select(Function(a) a.ToString))
        End Function
    End Class

    Public Class Attachment
        Public Property Name As String
        Public Property ContentId As String
        Public Property MediaType As String = "application/octet-stream"
        Friend Data As Byte()
        Public Sub Save(fileName As String)
            IO.File.WriteAllBytes(fileName, Data)
        End Sub
    End Class

    Public Class AttachmentCollection
        Inherits List(Of Attachment)
    End Class

    Public Class LinkedResourceCollection
        Inherits List(Of Attachment)
    End Class

    ''' <summary>A mail message read from .eml (MimeKit) or .msg/.oft (MsgReader), saved as .eml, .msg (MsgKit) or HTML.</summary>
    Public Class MailMessage
        Implements IDisposable

        Friend LoadedAsMsg As Boolean
        Public Property Subject As String = String.Empty
        Public Property From As MailAddress
        Public Property Sender As MailAddress
        Public ReadOnly Property [To] As New MailAddressCollection
        Public ReadOnly Property CC As New MailAddressCollection
        Public ReadOnly Property Bcc As New MailAddressCollection
        Public Property [Date] As DateTime = DateTime.Now
        Public Property TimeZoneOffset As TimeSpan
        Public Property Body As String = String.Empty
        Public Property HtmlBody As String = String.Empty
        Public Property IsBodyHtml As Boolean
        Friend Property BodyRtf As String
        Public ReadOnly Property Attachments As New AttachmentCollection
        Public ReadOnly Property LinkedResources As New LinkedResourceCollection
        Public Property MessageId As String

        Public Sub SetHtmlBody(html As String, isBodyHtml As Boolean)
            HtmlBody = If(html, String.Empty)
            Me.IsBodyHtml = isBodyHtml
        End Sub

        Public Shared Function Load(fileName As String) As MailMessage
            Dim ab As Byte() = IO.File.ReadAllBytes(fileName)
            If ab.Length >= 4 AndAlso ab(0) = &HD0 AndAlso ab(1) = &HCF AndAlso ab(2) = &H11 AndAlso ab(3) = &HE0 Then
                Return Mapi.MapiMessage.Load(New IO.MemoryStream(ab)).ToMailMessage
            End If
            Return FromMime(MimeKit.MimeMessage.Load(New IO.MemoryStream(ab)))
        End Function

        Public Shared Function Load(fileName As String, options As Object) As MailMessage
            ' The options are ignored here, and the format is decided only by the file's first
            ' bytes. Aspose.Email applies the settings of the load options it is given.
            Return Load(fileName)
        End Function

        Private Shared Function FromMime(m As MimeKit.MimeMessage) As MailMessage
            Dim o As New MailMessage
            o.Subject = If(m.Subject, String.Empty)
            Dim oFrom As MimeKit.MailboxAddress = m.From.Mailboxes.FirstOrDefault
            If oFrom IsNot Nothing Then
                o.From = New MailAddress(oFrom.Address, oFrom.Name) With {.OriginalAddressString = oFrom.ToString}
            End If
            If m.Sender IsNot Nothing Then
                o.Sender = New MailAddress(m.Sender.Address, m.Sender.Name) With {.OriginalAddressString = m.Sender.ToString}
            ElseIf o.From IsNot Nothing Then
                o.Sender = New MailAddress(o.From.Address, o.From.DisplayName) With {.OriginalAddressString = o.From.OriginalAddressString}
            End If
            For Each a In m.To.Mailboxes : o.To.Add(New MailAddress(a.Address, a.Name)) : Next
            For Each a In m.Cc.Mailboxes : o.CC.Add(New MailAddress(a.Address, a.Name)) : Next
            For Each a In m.Bcc.Mailboxes : o.Bcc.Add(New MailAddress(a.Address, a.Name)) : Next
            o.Date = m.Date.LocalDateTime
            o.Body = If(m.TextBody, HtmlText(m.HtmlBody))
            o.HtmlBody = If(m.HtmlBody, String.Empty)
            o.IsBodyHtml = m.HtmlBody IsNot Nothing
            o.MessageId = m.MessageId
            For Each e As MimeKit.MimeEntity In m.Attachments
                Dim p As MimeKit.MimePart = TryCast(e, MimeKit.MimePart)
                If p Is Nothing Then Continue For
                Using ms As New IO.MemoryStream
                    p.Content.DecodeTo(ms)
                    o.Attachments.Add(New Attachment With {.Name = p.FileName, .ContentId = p.ContentId, .MediaType = p.ContentType.MimeType, .Data = ms.ToArray})
                End Using
            Next
            For Each e As MimeKit.MimeEntity In m.BodyParts
                Dim p As MimeKit.MimePart = TryCast(e, MimeKit.MimePart)
                If p Is Nothing OrElse p.IsAttachment OrElse TypeOf p Is MimeKit.TextPart OrElse String.IsNullOrEmpty(p.ContentId) Then Continue For
                Using ms As New IO.MemoryStream
                    p.Content.DecodeTo(ms)
                    o.LinkedResources.Add(New Attachment With {.Name = p.FileName, .ContentId = p.ContentId, .MediaType = p.ContentType.MimeType, .Data = ms.ToArray})
                End Using
            Next
            Return o
        End Function

        ''' <summary>The text of an HTML body, for a mail with no text part: its words, a line break for each line or block tag; head, script and style left out.</summary>
        Friend Shared Function HtmlText(html As String) As String
            If String.IsNullOrEmpty(html) Then Return String.Empty
            Dim sb As New Text.StringBuilder
            Dim oTokenizer As New MimeKit.Text.HtmlTokenizer(New IO.StringReader(html))
            Dim t As MimeKit.Text.HtmlToken = Nothing
            Dim nHidden As Integer = 0
            While oTokenizer.ReadNextToken(t)
                Dim oTag As MimeKit.Text.HtmlTagToken = TryCast(t, MimeKit.Text.HtmlTagToken)
                If oTag Is Nothing Then
                    If nHidden = 0 AndAlso TypeOf t Is MimeKit.Text.HtmlDataToken Then sb.Append(Text.RegularExpressions.Regex.Replace(DirectCast(t, MimeKit.Text.HtmlDataToken).Data, "\s+", " "))
                    Continue While
                End If
                Select Case oTag.Id
                    Case MimeKit.Text.HtmlTagId.Head, MimeKit.Text.HtmlTagId.Script, MimeKit.Text.HtmlTagId.Style
                        If Not oTag.IsEmptyElement Then nHidden = Math.Max(0, nHidden + If(oTag.IsEndTag, -1, 1))
                    Case MimeKit.Text.HtmlTagId.Br, MimeKit.Text.HtmlTagId.P, MimeKit.Text.HtmlTagId.Div, MimeKit.Text.HtmlTagId.Tr, MimeKit.Text.HtmlTagId.Li,
                         MimeKit.Text.HtmlTagId.H1, MimeKit.Text.HtmlTagId.H2, MimeKit.Text.HtmlTagId.H3, MimeKit.Text.HtmlTagId.H4, MimeKit.Text.HtmlTagId.H5, MimeKit.Text.HtmlTagId.H6
                        sb.Append(vbCrLf)
                End Select
            End While
            Dim sText As String = String.Join(vbCrLf, sb.ToString.Split({vbCrLf}, StringSplitOptions.None).Select(Function(l) l.Trim))
            Return Text.RegularExpressions.Regex.Replace(sText, "(\r\n){3,}", vbCrLf & vbCrLf).Trim
        End Function

        Friend Function ToMime() As MimeKit.MimeMessage
            Dim m As New MimeKit.MimeMessage
            If From IsNot Nothing Then m.From.Add(From.ToMailbox)
            If Sender IsNot Nothing AndAlso From IsNot Nothing AndAlso Not String.Equals(Sender.Address, From.Address, StringComparison.OrdinalIgnoreCase) Then m.Sender = Sender.ToMailbox
            For Each a In [To] : m.To.Add(a.ToMailbox) : Next
            For Each a In CC : m.Cc.Add(a.ToMailbox) : Next
            For Each a In Bcc : m.Bcc.Add(a.ToMailbox) : Next
            m.Subject = Subject
            m.Date = New DateTimeOffset([Date])
            If Not String.IsNullOrEmpty(MessageId) Then m.MessageId = MessageId
            Dim b As New MimeKit.BodyBuilder
            b.TextBody = Body
            If IsBodyHtml AndAlso Not String.IsNullOrEmpty(HtmlBody) Then b.HtmlBody = HtmlBody
            For Each a As Attachment In LinkedResources
                Dim r As MimeKit.MimeEntity = b.LinkedResources.Add(If(a.Name, "resource"), a.Data, MimeKit.ContentType.Parse(a.MediaType))
                r.ContentId = a.ContentId
            Next
            For Each a As Attachment In Attachments
                b.Attachments.Add(If(a.Name, "attachment"), a.Data, MimeKit.ContentType.Parse(a.MediaType))
            Next
            m.Body = b.ToMessageBody
            Return m
        End Function

        ''' <summary>Saves in the format the message was loaded in.</summary>
        Public Sub Save(fileName As String)
            Save(fileName, If(LoadedAsMsg, CType(SaveOptions.DefaultMsgUnicode, SaveOptions), SaveOptions.DefaultEml))
        End Sub

        Public Sub Save(fileName As String, options As SaveOptions)
            Using f As IO.FileStream = IO.File.Create(fileName)
                Save(f, options)
            End Using
        End Sub

        Public Sub Save(stream As IO.Stream, options As SaveOptions)
            Select Case options.MailMessageSaveType
                Case MailMessageSaveType.EmlFormat
                    ToMime().WriteTo(stream)
                Case MailMessageSaveType.OutlookMessageFormat, MailMessageSaveType.OutlookMessageFormatUnicode
                    ' Both the ANSI and the Unicode request go through the same MsgKit writer, so
                    ' this choice has no effect here. Aspose.Email writes the matching .msg
                    ' variant.
                    Mapi.MapiMessage.FromMailMessage(Me).Save(stream)
                Case MailMessageSaveType.HtmlFormat
                    Dim ab As Byte() = Text.Encoding.UTF8.GetBytes(ToHtml(TryCast(options, HtmlSaveOptions)))
                    stream.Write(ab, 0, ab.Length)
                Case Else
                    ' MHtmlFormat lands here and throws in this stub. Aspose.Email can save a
                    ' message as MHTML.
                    Throw New NotSupportedException("Saving a message as " & options.MailMessageSaveType.ToString & " is not available.")
            End Select
        End Sub

        Private Shared Function Enc(s As String) As String
            Return Net.WebUtility.HtmlEncode(If(s, String.Empty))
        End Function

        Private Shared Function AddressText(a As MailAddress, bComplete As Boolean) As String
            If a Is Nothing Then Return String.Empty
            If bComplete OrElse String.IsNullOrEmpty(a.DisplayName) Then Return a.ToString
            Return a.DisplayName
        End Function

        ''' <summary>The message as an HTML page: a header table (when WriteHeader) and the body.</summary>
        Friend Function ToHtml(options As HtmlSaveOptions) As String
            ' Only WriteHeader, WriteOutlineAttachments and the WriteComplete flags are read.
            ' DisplayAsOutlook changes nothing in this stub, whereas Aspose.Email uses it to lay
            ' the page out as Outlook shows it.
            Dim f As HtmlFormatOptions = If(options Is Nothing, HtmlFormatOptions.None, options.HtmlFormatOptions)
            Dim bAll As Boolean = (f And HtmlFormatOptions.WriteCompleteEmailAddress) <> 0
            Dim sb As New Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body>")
            If (f And HtmlFormatOptions.WriteHeader) <> 0 Then
                sb.Append("<table>")
                Dim addRow = Sub(sName As String, sValue As String)
                                 If Not String.IsNullOrEmpty(sValue) Then sb.Append("<tr><td><b>" & sName & ":</b></td><td>" & Enc(sValue) & "</td></tr>")
                             End Sub
                addRow("From", AddressText(From, bAll OrElse (f And HtmlFormatOptions.WriteCompleteFromEmailAddress) <> 0))
                addRow("Sent", [Date].Add(TimeZoneOffset).ToString("dddd, d MMMM yyyy HH:mm"))
                addRow("To", String.Join("; ", [To].Select(Function(a) AddressText(a, bAll OrElse (f And HtmlFormatOptions.WriteCompleteToEmailAddress) <> 0))))
                addRow("Cc", String.Join("; ", CC.Select(Function(a) AddressText(a, bAll OrElse (f And HtmlFormatOptions.WriteCompleteCcEmailAddress) <> 0))))
                addRow("Bcc", String.Join("; ", Bcc.Select(Function(a) AddressText(a, bAll OrElse (f And HtmlFormatOptions.WriteCompleteBccEmailAddress) <> 0))))
                addRow("Subject", Subject)
                If (f And HtmlFormatOptions.WriteOutlineAttachments) <> 0 Then addRow("Attachments", String.Join("; ", Attachments.Select(Function(a) a.Name)))
                sb.Append("</table><hr/>")
            End If
            If IsBodyHtml AndAlso Not String.IsNullOrEmpty(HtmlBody) Then
                Dim s As String = HtmlBody
                Dim iStart As Integer = s.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
                If iStart >= 0 Then
                    iStart = s.IndexOf(">"c, iStart) + 1
                    Dim iEnd As Integer = s.LastIndexOf("</body", StringComparison.OrdinalIgnoreCase)
                    s = s.Substring(iStart, If(iEnd > iStart, iEnd, s.Length) - iStart)
                End If
                sb.Append(s)
            Else
                sb.Append("<pre style=""font-family:inherit;white-space:pre-wrap"">" & Enc(Body) & "</pre>")
            End If
            sb.Append("</body></html>")
            Return sb.ToString
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Aspose.Email.Mapi

    Public Enum OutlookMessageFormat
        Unicode
        Ascii
    End Enum

    <Flags>
    Public Enum MapiMessageFlags
        MSGFLAG_READ = 1
        MSGFLAG_UNMODIFIED = 2
        MSGFLAG_SUBMIT = 4
        MSGFLAG_UNSENT = 8
        MSGFLAG_HASATTACH = 16
        MSGFLAG_FROMME = 32
    End Enum

    Public Enum MapiRecipientType
        MAPI_ORIG = 0
        MAPI_TO = 1
        MAPI_CC = 2
        MAPI_BCC = 3
    End Enum

    Public Class MapiRecipient
        Public Property EmailAddress As String
        Public Property DisplayName As String
        Public Property RecipientType As MapiRecipientType
    End Class

    Public Class MapiRecipientCollection
        Inherits List(Of MapiRecipient)
        Public Overloads Sub Add(address As String, displayName As String, recipientType As MapiRecipientType)
            MyBase.Add(New MapiRecipient With {.EmailAddress = address, .DisplayName = displayName, .RecipientType = recipientType})
        End Sub
    End Class

    Public Class MapiAttachment
        Public Property LongFileName As String
        Public Property FileName As String
        Public Property ContentId As String
        Public Property IsInline As Boolean
        Public Property BinaryData As Byte()
        Public Sub Save(fileName As String)
            IO.File.WriteAllBytes(fileName, BinaryData)
        End Sub
        Public Sub Save(stream As IO.Stream)
            stream.Write(BinaryData, 0, BinaryData.Length)
        End Sub
    End Class

    Public Class MapiAttachmentCollection
        Inherits List(Of MapiAttachment)
    End Class

    ''' <summary>An Outlook message: read from .msg/.oft with MsgReader, written with MsgKit.</summary>
    Public Class MapiMessage
        Implements IDisposable

        Private mFlags As MapiMessageFlags = MapiMessageFlags.MSGFLAG_UNSENT
        Public Property Subject As String = String.Empty
        Public Property Body As String = String.Empty
        Public Property BodyHtml As String = String.Empty
        Public Property BodyRtf As String = String.Empty
        Public Property SenderName As String = String.Empty
        Public Property SenderEmailAddress As String = String.Empty
        Public Property ClientSubmitTime As DateTime
        Public Property DeliveryTime As DateTime
        Public Property InternetMessageId As String
        Public ReadOnly Property Recipients As New MapiRecipientCollection
        Public ReadOnly Property Attachments As New MapiAttachmentCollection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The format argument is not kept, and Save writes every message the same way.
        ''' Aspose.Email keeps the chosen Unicode or ANSI format for saving.
        ''' </summary>
        Public Sub New(format As OutlookMessageFormat)
        End Sub

        Public ReadOnly Property Flags As MapiMessageFlags
            Get
                Return mFlags
            End Get
        End Property

        Public Sub SetMessageFlags(flags As MapiMessageFlags)
            mFlags = flags
        End Sub

        ''' <summary>Reads an Outlook .msg/.oft; a MIME (.eml) file is read as a MailMessage and taken over.</summary>
        Public Shared Function Load(fileName As String) As MapiMessage
            Dim ab As Byte() = IO.File.ReadAllBytes(fileName)
            If ab.Length >= 4 AndAlso ab(0) = &HD0 AndAlso ab(1) = &HCF AndAlso ab(2) = &H11 AndAlso ab(3) = &HE0 Then Return Load(New IO.MemoryStream(ab))
            Return FromMailMessage(MailMessage.Load(fileName))
        End Function

        Public Shared Function Load(stream As IO.Stream) As MapiMessage
            Dim o As New MapiMessage
            Using m As New MsgReader.Outlook.Storage.Message(stream)
                o.Subject = If(m.Subject, String.Empty)
                o.Body = If(m.BodyText, String.Empty)
                o.BodyHtml = If(m.BodyHtml, String.Empty)
                o.BodyRtf = If(m.BodyRtf, String.Empty)
                If m.Sender IsNot Nothing Then
                    o.SenderName = If(m.Sender.DisplayName, String.Empty)
                    o.SenderEmailAddress = If(m.Sender.Email, String.Empty)
                End If
                If m.SentOn.HasValue Then o.ClientSubmitTime = m.SentOn.Value.LocalDateTime
                If m.ReceivedOn.HasValue Then o.DeliveryTime = m.ReceivedOn.Value.LocalDateTime
                o.InternetMessageId = m.Id
                ' Flags come only from whether a sent time exists: READ when it does, UNSENT
                ' otherwise. They are not read from the flags stored in the file, as Aspose.Email
                ' does. So a sent but unread message comes back marked READ, and any other stored
                ' flag is lost apart from HASATTACH, which is added below.
                o.mFlags = If(m.SentOn.HasValue, MapiMessageFlags.MSGFLAG_READ, MapiMessageFlags.MSGFLAG_UNSENT)
                For Each r In m.Recipients
                    Dim t As MapiRecipientType = MapiRecipientType.MAPI_TO
                    If r.Type.HasValue AndAlso r.Type.Value = MsgReader.Outlook.RecipientType.Cc Then t = MapiRecipientType.MAPI_CC
                    If r.Type.HasValue AndAlso r.Type.Value = MsgReader.Outlook.RecipientType.Bcc Then t = MapiRecipientType.MAPI_BCC
                    o.Recipients.Add(If(r.Email, String.Empty), If(r.DisplayName, String.Empty), t)
                Next
                For Each a As Object In m.Attachments
                    Dim oAtt As MsgReader.Outlook.Storage.Attachment = TryCast(a, MsgReader.Outlook.Storage.Attachment)
                    If oAtt IsNot Nothing Then
                        o.Attachments.Add(New MapiAttachment With {.LongFileName = oAtt.FileName, .FileName = oAtt.FileName, .ContentId = oAtt.ContentId, .IsInline = oAtt.IsInline, .BinaryData = oAtt.Data})
                    End If
                Next
            End Using
            If o.Attachments.Count > 0 Then o.mFlags = o.mFlags Or MapiMessageFlags.MSGFLAG_HASATTACH
            Return o
        End Function

        Public Shared Function FromMailMessage(message As MailMessage) As MapiMessage
            Dim o As New MapiMessage
            o.Subject = message.Subject
            o.Body = message.Body
            o.BodyHtml = If(message.IsBodyHtml, message.HtmlBody, String.Empty)
            o.BodyRtf = If(String.IsNullOrEmpty(message.BodyRtf), RtfFromText(message.Body), message.BodyRtf)
            Dim oFrom As MailAddress = If(message.From, message.Sender)
            If oFrom IsNot Nothing Then
                o.SenderName = oFrom.DisplayName
                o.SenderEmailAddress = oFrom.Address
            End If
            o.ClientSubmitTime = message.Date
            o.DeliveryTime = message.Date
            o.InternetMessageId = message.MessageId
            o.mFlags = MapiMessageFlags.MSGFLAG_READ
            For Each a In message.To : o.Recipients.Add(a.Address, a.DisplayName, MapiRecipientType.MAPI_TO) : Next
            For Each a In message.CC : o.Recipients.Add(a.Address, a.DisplayName, MapiRecipientType.MAPI_CC) : Next
            For Each a In message.Bcc : o.Recipients.Add(a.Address, a.DisplayName, MapiRecipientType.MAPI_BCC) : Next
            For Each a In message.Attachments
                o.Attachments.Add(New MapiAttachment With {.LongFileName = a.Name, .FileName = a.Name, .BinaryData = a.Data})
            Next
            For Each a In message.LinkedResources
                o.Attachments.Add(New MapiAttachment With {.LongFileName = a.Name, .FileName = a.Name, .ContentId = a.ContentId, .IsInline = True, .BinaryData = a.Data})
            Next
            Return o
        End Function

        Friend Function ToMailMessage() As MailMessage
            Dim o As New MailMessage With {.LoadedAsMsg = True}
            o.Subject = Subject
            o.Body = If(String.IsNullOrEmpty(Body), MailMessage.HtmlText(BodyHtml), Body)
            o.HtmlBody = BodyHtml
            o.IsBodyHtml = Not String.IsNullOrEmpty(BodyHtml)
            o.BodyRtf = BodyRtf
            o.From = New MailAddress(SenderEmailAddress, SenderName)
            o.Sender = New MailAddress(SenderEmailAddress, SenderName)
            If ClientSubmitTime <> DateTime.MinValue Then o.Date = ClientSubmitTime
            o.MessageId = InternetMessageId
            For Each r In Recipients
                Dim a As New MailAddress(r.EmailAddress, r.DisplayName)
                Select Case r.RecipientType
                    Case MapiRecipientType.MAPI_CC : o.CC.Add(a)
                    Case MapiRecipientType.MAPI_BCC : o.Bcc.Add(a)
                    Case Else : o.To.Add(a)
                End Select
            Next
            For Each a In Attachments
                Dim oAtt As New Attachment With {.Name = If(String.IsNullOrEmpty(a.LongFileName), a.FileName, a.LongFileName), .ContentId = a.ContentId, .Data = a.BinaryData}
                oAtt.MediaType = MimeKit.MimeTypes.GetMimeType(If(oAtt.Name, "x.bin"))
                If a.IsInline AndAlso Not String.IsNullOrEmpty(a.ContentId) Then o.LinkedResources.Add(oAtt) Else o.Attachments.Add(oAtt)
            Next
            Return o
        End Function

        Friend Shared Function RtfFromText(s As String) As String
            Dim sb As New Text.StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Calibri;}}\f0 ")
            For Each ch As Char In If(s, String.Empty)
                Select Case ch
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                    Case ChrW(10) : sb.Append("\par ")
                    Case ChrW(13)
                    Case Else
                        If AscW(ch) > 127 Then sb.Append("\u" & AscW(ch).ToString & "?") Else sb.Append(ch)
                End Select
            Next
            Return sb.Append("}").ToString
        End Function

        Public Sub Save(fileName As String)
            Using f As IO.FileStream = IO.File.Create(fileName)
                Save(f)
            End Using
        End Sub

        Public Sub Save(fileName As String, options As MsgSaveOptions)
            ' The options, PreserveOriginalDates among them, are ignored here. The sent and
            ' received times are written whenever they differ from DateTime.MinValue, whereas
            ' Aspose.Email applies the MsgSaveOptions it is given.
            Save(fileName)
        End Sub

        Public Sub Save(stream As IO.Stream)
            Dim bHtml As Boolean = Not String.IsNullOrEmpty(BodyHtml)
            Dim oSender As New MsgKit.Sender(If(SenderEmailAddress, String.Empty), If(SenderName, String.Empty), AddressType.Smtp, If(bHtml, MessageFormat.TextAndHtml, MessageFormat.TextOnly), False, False)
            Using e As New MsgKit.Email(oSender, Subject, (mFlags And MapiMessageFlags.MSGFLAG_UNSENT) <> 0, False, False)
                For Each r In Recipients
                    Select Case r.RecipientType
                        Case MapiRecipientType.MAPI_CC : e.Recipients.AddCc(r.EmailAddress, r.DisplayName, AddressType.Smtp, MapiObjectType.MAPI_MAILUSER, RecipientRowDisplayType.MessagingUser)
                        Case MapiRecipientType.MAPI_BCC : e.Recipients.AddBcc(r.EmailAddress, r.DisplayName, AddressType.Smtp, MapiObjectType.MAPI_MAILUSER, RecipientRowDisplayType.MessagingUser)
                        Case Else : e.Recipients.AddTo(r.EmailAddress, r.DisplayName, AddressType.Smtp, MapiObjectType.MAPI_MAILUSER, RecipientRowDisplayType.MessagingUser)
                    End Select
                Next
                e.BodyText = Body
                If bHtml Then e.BodyHtml = BodyHtml
                If Not String.IsNullOrEmpty(BodyRtf) Then e.BodyRtf = BodyRtf
                If ClientSubmitTime <> DateTime.MinValue Then e.SentOn = ClientSubmitTime.ToUniversalTime
                If DeliveryTime <> DateTime.MinValue Then e.ReceivedOn = DeliveryTime.ToUniversalTime
                If Not String.IsNullOrEmpty(InternetMessageId) Then e.InternetMessageId = InternetMessageId
                For Each a In Attachments
                    e.Attachments.Add(New IO.MemoryStream(a.BinaryData), If(String.IsNullOrEmpty(a.LongFileName), a.FileName, a.LongFileName), -1, a.IsInline, If(a.ContentId, String.Empty))
                Next
                e.Save(stream)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
