Imports System.IO
Imports ezsettings.ezsettings
Imports MailKit.Security
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
'''  Class used to send emails.
''' </summary>
Public Class ezemail

    ''' <summary>
    ''' Symmetric key used for des encryption.
    ''' </summary>
    Friend Const key As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' Symmetric provider algorithm.
    ''' </summary>
    Private Shared DES As New System.Security.Cryptography.TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Decrypts an encrypted string using a given key.
    ''' </summary>
    ''' <param name="encryptedString">Encrypted string to decrypt.</param>
    ''' <param name="key">Symmetric key used to decrypt.</param>
    ''' <returns>System.Security.SecureString object.</returns>
    Public Shared Function Decrypt(ByVal encryptedString As String, ByVal key As String) As System.Security.SecureString
        Dim DecryptedText As String = ""

        DES.Key = New Guid(key).ToByteArray()

        Dim Buffer As Byte() = Convert.FromBase64String(encryptedString)

        '' Extract initialization vector.
        Dim initializationVector As Byte() = New Byte(CInt(DES.BlockSize / 8 - 1)) {}

        '' Extract payload.
        Dim payload As Byte() = New Byte(Buffer.Length - initializationVector.Length - 1) {}

        Array.Copy(Buffer, initializationVector, initializationVector.Length)
        Array.Copy(Buffer, initializationVector.Length, payload, 0, payload.Length)

        DES.IV = initializationVector
        DES.Mode = CipherMode.CBC

        '' And decrypt.
        Dim decryptor As System.Security.Cryptography.ICryptoTransform = DES.CreateDecryptor(DES.Key, DES.IV)

        Using mstream As New MemoryStream(payload)
            Using cstream As New CryptoStream(mstream, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
                Using r As New StreamReader(cstream)
                    DecryptedText = r.ReadToEnd()
                End Using
            End Using
        End Using

        Return getSecureString(DecryptedText)
    End Function

    ''' <summary>
    ''' Generates a System.Security.SecureString from a regular String.
    ''' </summary>
    ''' <param name="inputString">Regular String.</param>
    ''' <returns>System.Security.SecureString.</returns>
    Public Shared Function getSecureString(ByVal inputString As String) As System.Security.SecureString

        Dim esString As New System.Security.SecureString
        For Each c As Char In inputString
            esString.AppendChar(c)
        Next

        esString.MakeReadOnly()
        Return esString

    End Function

    ''' <summary>
    ''' Generates a jEmailNotificationSetup object based on settings from a ezSettings object.
    ''' </summary>
    ''' <param name="sets">ezSettings object.</param>
    ''' <param name="recipientList">ArrayList containing the list of emails to send the message to.</param>
    ''' <returns>jEmailNotificationSetup object.</returns>
    ''' <remarks>ezSettings object must contain the following keys:
    ''' <para>'Smpt_EmailServerPort'</para>
    ''' <para>'Smpt_EmailSecurityProtocol'</para>
    ''' <para>'Smpt_EmailServer'</para>
    ''' <para>'Smpt_EmailReqAuth'</para>
    ''' <para>'Smpt_EmailUserName'</para>
    ''' <para>'Smpt_Enc_EPwd'</para>
    ''' <para>'Smpt_EmailReqSSL'</para>
    ''' <para>'Smpt_FromEmail'</para>
    ''' </remarks>
    Public Shared Function GetEmailNotificationSetup(ByVal sets As ezsettings.ezsettings, ByVal recipientList As ArrayList) As jEmailNotificationSetup

        Try

            Dim SecurityOptions As Double

            SecurityOptions = CDbl(sets.Setting("Smpt_EmailSecurityProtocol"))
            If SecurityOptions = Double.MinValue Then SecurityOptions = 1

            Return New jEmailNotificationSetup(sets.Setting("Smpt_EmailServer"), IIf(CDbl(sets.Setting("Smpt_EmailReqAuth")) = 0, False, True), sets.Setting("Smpt_EmailUserName"), sets.Setting("Smpt_Enc_EPwd"),
                                               recipientList, IIf(CDbl(sets.Setting("Smpt_EmailReqSSL")) = 0, False, True), sets.Setting("Smpt_FromEmail"), CInt(sets.Setting("Smpt_EmailServerPort")), CInt(SecurityOptions))

        Catch ex As Exception
            Console.WriteLine(ex)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Sends an email to a given list of recipients.
    ''' </summary>
    ''' <param name="EmailSubject">Email's subject.</param>
    ''' <param name="EmailMsg">Email's message.</param>
    ''' <param name="EMSetup">jEmailNotificationSetup object to be used.</param>
    ''' <param name="html">If true send message as html. Otherwise, send message as plain text.</param>
    Public Shared Sub SendEmail(ByVal EmailSubject As String, ByVal EmailMsg As String, ByVal EMSetup As jEmailNotificationSetup, Optional html As Boolean = False)

        Dim slog As StreamReader = Nothing
        Dim logStream As MemoryStream = Nothing
        Dim smtpClientLog As String

        Try
            Try
                Dim msg As New MimeKit.MimeMessage

                Try
                    msg.From.Add(New MimeKit.MailboxAddress("", EMSetup.FromEmail))
                Catch ex As Exception
                    Throw
                End Try

                Try
                    For Each s As String In EMSetup.RecipientList
                        msg.To.Add(New MimeKit.MailboxAddress("", s))
                    Next
                Catch ex As Exception
                    Throw
                End Try

                msg.Subject = EmailSubject

                Dim bodyPart As MimeKit.TextPart

                If html Then
                    bodyPart = New MimeKit.TextPart("html")
                Else
                    bodyPart = New MimeKit.TextPart("plain")
                End If

                bodyPart.Text = EmailMsg
                msg.Body = bodyPart

                logStream = New MemoryStream()

                Using sc As New MailKit.Net.Smtp.SmtpClient(New ProtocolLogger(logStream, False))

                    If EMSetup.RequiresSSL Then
                        sc.Connect(EMSetup.ServerAddress, EMSetup.Port, CType(EMSetup.SecurityOptionsIndex, SecureSocketOptions))
                    Else
                        sc.Connect(EMSetup.ServerAddress, EMSetup.Port, SecureSocketOptions.None)
                    End If

                    If EMSetup.RequiresAuthentication Then
                        sc.Authenticate(EMSetup.UserName, getStringFromSecureString(Decrypt(EMSetup.Pwd, key)))
                    End If

                    sc.Send(msg)

                    sc.Disconnect(True)

                    ' The client's logger owns logStream, so the log is read before the client is disposed.
                    logStream.Position = 0

                    slog = New StreamReader(logStream)

                    smtpClientLog = slog.ReadToEnd
                End Using

            Catch ex As Exception
                Throw
            End Try
        Finally
            If Not IsNothing(slog) Then slog.Dispose()
            If Not IsNothing(logStream) Then logStream.Dispose()
        End Try
    End Sub

    Private Shared Function getStringFromSecureString(ByVal secureString As System.Security.SecureString) As String
        Dim unmanagedString As System.IntPtr = System.IntPtr.Zero

        Try
            unmanagedString = System.Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(secureString)
            Return System.Runtime.InteropServices.Marshal.PtrToStringUni(unmanagedString)
        Finally
            System.Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString)
        End Try
    End Function

End Class

''' <summary>
''' Represents the setup used to send an email.
''' </summary>
<Serializable()>
Public Class jEmailNotificationSetup
    Private mRecipientList As ArrayList = Nothing

    Public ServerAddress As String = ""
    Public RequiresAuthentication As Boolean = False
    Public UserName As String = ""
    Public Pwd As String
    Public RequiresSSL As Boolean = False
    Public FromEmail As String = ""
    Public HasChanges As Boolean = False
    Public Port As Integer = -1
    Public SecurityOptionsIndex As Integer = -1

    ''' <summary>
    ''' Creates a new instance of jEmailNotificationSetup.
    ''' </summary>
    ''' <param name="pServerAddress">SMTP server address.</param>
    ''' <param name="pRequiresAuthentication">True if server requires authentication.</param>
    ''' <param name="pUserName">User name.</param>
    ''' <param name="pPwd">Password.</param>
    ''' <param name="pRecipientList">Array list containing the list of emails to send the message to.</param>
    ''' <param name="pRequiresSSL">True if server uses ssl.</param>
    ''' <param name="pFromEmail">Sender's email.</param>
    ''' <param name="pPort">Port number to use.</param>
    ''' <param name="pSecurityOptionsIndex">Security option.  (0=none, 1=Auto, 2=SslOnConnect, 3=StartTls, 4=StartTlsWhenAvailable)</param>
    Public Sub New(ByVal pServerAddress As String, ByVal pRequiresAuthentication As Boolean, ByVal pUserName As String, ByVal pPwd As String, ByVal pRecipientList As ArrayList, ByVal pRequiresSSL As Boolean, ByVal pFromEmail As String,
                    ByVal pPort As Integer, ByVal pSecurityOptionsIndex As Integer)
        ServerAddress = pServerAddress
        RequiresAuthentication = pRequiresAuthentication
        UserName = pUserName
        Pwd = pPwd
        mRecipientList = pRecipientList
        RequiresSSL = pRequiresSSL
        FromEmail = pFromEmail
        HasChanges = False
        Port = pPort
        SecurityOptionsIndex = pSecurityOptionsIndex
    End Sub

    Public Property RecipientList() As ArrayList
        Get
            If IsNothing(mRecipientList) Then mRecipientList = New ArrayList
            Return mRecipientList
        End Get
        Set(ByVal value As ArrayList)
            mRecipientList = value
        End Set
    End Property

End Class
