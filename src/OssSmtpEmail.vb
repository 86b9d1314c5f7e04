' Builds and sends a plain-text email over SMTP, keeping the subject, body, recipients and
' attachment files on the instance between calls. Callers fill the properties and call
' AddAttachment, then SendSmtpEmail. SendSmtpEmail gets a configured SmtpClient from the nested
' OssSmtpDetails, copies the state into a MailMessage and raises SmtpEmailSent once the send
' returns. Sending never deletes attachments flagged as temporary; they stay on disk until
' CleanUpTemporaryAttachments is called.
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports FenvoRix.Foundation

Public Class OssSmtpEmail
    Public Event SmtpEmailSent As EventHandler(Of EventArgs)

    Public Property Subject As String
    Public Property Body As String

    ''' <summary>
    ''' Each entry may hold several addresses separated by semicolons; they are split and filtered
    ''' only when sending.
    ''' </summary>
    Public ReadOnly Property Recipients As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Exposes only the paths, not the delete flag, and is re-evaluated on every read, so it
    ''' reflects later AddAttachment calls.
    ''' </summary>
    Public ReadOnly Property Attachments As IEnumerable(Of String)
        Get
            Return m_Attachments.Select(Function(a) a.AttachmentLocation)
        End Get
    End Property
    Private ReadOnly m_Attachments As List(Of AttachmentItem) = New List(Of AttachmentItem)

    Public Sub AddAttachment(attachmentLocation As String, deleteAttachmentOnSend As Boolean)
        m_Attachments.Add(New AttachmentItem(attachmentLocation, deleteAttachmentOnSend))
    End Sub

    ''' <summary>
    ''' Deletes only files added with deleteAttachmentOnSend set. The entries stay in the list and
    ''' each per-file result is discarded. Call it after SendSmtpEmail returns, when the message and
    ''' its attachment streams have been disposed.
    ''' </summary>
    Public Sub CleanUpTemporaryAttachments()
        Dim tempAttachments = m_Attachments.Where(Function(a) a.DeleteAttachmentOnSend).ToList()
        tempAttachments.ForEach(
            Sub(a)
                a.DeleteAttachment()
            End Sub)
    End Sub

    ''' <summary>
    ''' Sends an email out using SmtpDetails passed in as a parameter
    ''' </summary>
    ''' <param name="smtpDetails">SmtpDetails (host, port, delivery method, etc.) that an SmtpClient will be created with to send email</param>
    ''' <returns>Success of email being sent</returns>
    Public Function SendSmtpEmail(smtpDetails As OssSmtpDetails,
                                  fromEmailAddress As String,
                                  Optional fromName As String = Nothing) As Boolean

        ' A missing sender throws, while missing recipients below only make the method return
        ' False.
        If String.IsNullOrEmpty(fromEmailAddress) Then
            LogFile.EnterTrace("OssSmtpEmail.SendSmtpEmail", "Not sending Email """ + Subject + """; no Sender was specified.")
            Throw New ArgumentNullException(NameOf(fromEmailAddress))
        End If

        If Recipients.IsNullOrEmpty Then
            LogFile.EnterTrace("OssSmtpEmail.SendSmtpEmail", "Not sending Email """ + Subject + """; no recipients.")
            Return False
        End If

        ' The message and the client are both disposed when the block ends, even when Send throws;
        ' exceptions from Send are not caught and reach the caller.
        Using messageToSend As New MailMessage
            Using smtpClient = smtpDetails.GetSmtpClient
                messageToSend.From = New MailAddress(fromEmailAddress, fromName)
                messageToSend.Subject = Subject
                messageToSend.IsBodyHtml = False
                messageToSend.Body = Body

                Attachments.ToList().ForEach(Sub(att) messageToSend.Attachments.Add(New Attachment(att)))

                Recipients.Where(Function(r) Not String.IsNullOrEmpty(r)).
                    SelectMany(Function(r) r.Split(";"c)).
                    Where(Function(r) r.IsValidEmailAddress(";"c)).
                    ToList().ForEach(Sub(r) messageToSend.[To].Add(r))

                LogFile.EnterTrace("OssSmtpEmail.SendSmtpEmail", "Sending Email """ + Subject + """")
                smtpClient.Send(messageToSend)

                OnSmtpEmailSent()
            End Using
        End Using

        Return True
    End Function
    Protected Overridable Sub OnSmtpEmailSent()
        RaiseEvent SmtpEmailSent(Me, EventArgs.Empty)
    End Sub

#Region "OSS SMTP Details class"
    ''' <summary>
    ''' Holds the connection settings and builds a new SmtpClient on each call; the caller owns and
    ''' disposes that client.
    ''' </summary>
    Public Class OssSmtpDetails
        Public Property Host As String
        Public Property PortNumber As Integer?
        Public Property EnableSsl As Boolean
        Public Property DeliveryMethod As SmtpDeliveryMethod
        Public Property Timeout As Integer?

        Public Property SmtpUserName As String
        Public Property SmtpPassword As String

        ''' <summary>
        ''' SSL and network delivery are on by default, but Host and PortNumber have no default and
        ''' must be set before GetSmtpClient.
        ''' </summary>
        Public Sub New()
            EnableSsl = True
            DeliveryMethod = SmtpDeliveryMethod.Network
        End Sub

        Public Function GetSmtpClient() As SmtpClient
            If Not PortNumber.HasValue Then
                LogFile.EnterTrace("OssSmtpEmail.GetSmtpClient", "Port Number was not specified.")
                Throw New Exception("Port must be specified to generate a SMTP Client.")
            End If

            If String.IsNullOrEmpty(Host) Then
                LogFile.EnterTrace("OssSmtpEmail.GetSmtpClient", "Host was not specified.")
                Throw New Exception("Host must be specified to generate a SMTP Client.")
            End If

            Dim smtpClient As New SmtpClient

            smtpClient.Host = Host
            smtpClient.Port = PortNumber.Value
            smtpClient.EnableSsl = EnableSsl
            smtpClient.DeliveryMethod = DeliveryMethod

            If Timeout.HasValue Then smtpClient.Timeout = Timeout.Value

            smtpClient.Credentials = GetCredentials()

            Return smtpClient
        End Function

        Private Function GetCredentials() As NetworkCredential
            ' Credentials are created only when both name and password are non-empty; otherwise
            ' the client gets Nothing and no credentials.
            If String.IsNullOrEmpty(SmtpUserName) Or String.IsNullOrEmpty(SmtpPassword) Then
                Return Nothing
            Else
                Return New NetworkCredential(SmtpUserName, SmtpPassword)
            End If
        End Function
    End Class
#End Region

#Region "Attachment item structure"
    Private Structure AttachmentItem
        Private ReadOnly m_AttachmentLocation As String
        Private ReadOnly m_DeleteAttachmentOnSend As Boolean

        Public Sub New(attachmentLocation As String, deleteAttachmentOnSend As Boolean)
            m_AttachmentLocation = attachmentLocation
            m_DeleteAttachmentOnSend = deleteAttachmentOnSend
        End Sub

        Public ReadOnly Property AttachmentLocation As String
            Get
                Return m_AttachmentLocation
            End Get
        End Property

        Public ReadOnly Property DeleteAttachmentOnSend As Boolean
            Get
                Return m_DeleteAttachmentOnSend
            End Get
        End Property

        ''' <summary>
        ''' Returns False instead of throwing on any delete failure, and File.Delete does nothing
        ''' for a file that is already gone, so repeated cleanup is harmless.
        ''' </summary>
        Public Function DeleteAttachment() As Boolean
            Try
                File.Delete(m_AttachmentLocation)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Structure
#End Region
End Class
