''' <summary>
''' Holds the metadata of one mail item (people, subject, dates, case and handler details,
''' attachment and appointment fields) and derives HashCode from its content. Both ProcessItem
''' overloads build one string from the subject followed by the body, each passed through
''' RedemptionCode.CheckString. They then store the result of Globals.GetHashKey in HashCode. None
''' of the other properties are set here.
''' </summary>
Public Class KHEmail
    Public Property HashCode As String
    Public Property IsMainMailFile As Boolean
    Public Property FromName As String
    Public Property ToName As String
    Public Property CC As String
    Public Property BCC As String
    Public Property Subject As String
    Public Property EntryID As String
    Public Property MailDate As DateTime
    Public Property SentDate As DateTime
    Public Property MailTime As String
    Public Property Body As String
    Public Property CaseRef As String
    Public Property Handler As String
    Public Property HandlerTeam As String
    Public Property AttachmentLocation As String
    Public Property AttachmentType As String
    Public Property AttachmentName As String
    Public Property DocumentClass As String
    Public Property ActionCode As String
    Public Property Direction As String
    Public Property RegisterAsCompleted As String
    Public Property WorkProcess As String
    Public Property Location As String
    Public Property Duration As Integer
    Public Property TrackReference As Integer
    Public Property AppointmentHandler As String = Nothing
    Public Property AppointmentActionType As String = Nothing

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Late-bound overload: Subject and Body are resolved at run time on whatever objects are
    ''' passed. The subject always comes from orItem.
    ''' </summary>
    Public Sub ProcessItem(orItem As Object, orDecryptedItem As Object)
        Dim oStr As String = ""
        If (orItem Is Nothing) Then
            oStr = ""
        Else
            ' Each read has its own Try, so if reading Subject throws, the body is still appended.
            ' The hash is then built from the body alone.
            Try
                oStr = oStr & RedemptionCode.CheckString(orItem.Subject)
            Catch

            End Try

            Try
                ' When a decrypted copy is given, its body replaces orItem's. If reading it
                ' throws, nothing is appended; there is no fallback to orItem.Body.
                If (Not orDecryptedItem Is Nothing) Then
                    oStr = oStr & RedemptionCode.CheckString(orDecryptedItem.Body)
                Else
                    oStr = oStr & RedemptionCode.CheckString(orItem.Body)
                End If

            Catch

            End Try
        End If
        ' This also runs when the item is Nothing, so HashCode is always reassigned, hashing the
        ' empty string.
        Me.HashCode = Globals.GetHashKey(oStr)
    End Sub

    ''' <summary>
    ''' Early-bound variant for an Outlook MailItem with no decrypted alternative. It concatenates
    ''' in the same subject-then-body order as the other overload.
    ''' </summary>
    Public Sub ProcessItem(ooItem As Microsoft.Office.Interop.Outlook.MailItem)
        Dim oStr As String = ""
        If (ooItem Is Nothing) Then
            oStr = ""
        Else
            Try
                oStr = oStr & RedemptionCode.CheckString(ooItem.Subject)
            Catch

            End Try

            Try
                oStr = oStr & RedemptionCode.CheckString(ooItem.Body)
            Catch

            End Try
        End If
        Me.HashCode = Globals.GetHashKey(oStr)
    End Sub


End Class
