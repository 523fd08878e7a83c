Imports MELRADEXLicenseLib4


Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Collections.Generic
Imports System.IO

Imports DorleTra.MELRADEXCommon


''' <summary>
''' The purpose of this class is to provide an easy way for creating an e-mail message
''' and sending that e-mail message.  This class can also be used for sending a single
''' e-mail message to a large number of recipients, such as a company newsletter.
''' </summary>
Partial Public Class SendEmail
    Implements IDisposable

    ''' <summary>
    ''' Prefix for the routine names passed to MELRADEX_RoutinePush, so trace entries read as
    ''' "SendEmail.&lt;method&gt;".
    ''' </summary>
    Private Const ModuleName = "SendEmail"

    Private m_SMTPServer As String = ""
    Private m_SMTPPort As Integer = 25
    Private m_MsgFrom As String = ""
    Private m_MsgFromName As String = ""
    Private m_MsgTo As String = ""
    Private m_MsgToName As String = ""
    Private m_MsgBCC As String = ""
    Private m_MsgReplyTo As String = ""
    Private m_MsgSubject As String = ""
    Private m_MsgText As String = ""
    Private m_HTMLText As String = ""
    Private m_IsBodyHtml As Boolean = False
    Private m_Register1 As String = ""
    Private m_Register2 As String = ""
    ''' <summary>
    ''' Stays Nothing until the first AddAttachment. The list and every attachment in it are
    ''' disposed and dropped at the end of each SendEmail call and in Dispose, so an attachment goes
    ''' out with one message only.
    ''' </summary>
    Private m_Attachments As List(Of Attachment)

    ''' <summary>
    ''' Raised after each batch is handed to the mail client. NumSent is the running total of
    ''' recipients so far, and NumMessages is the To plus Bcc recipient count for the whole send.
    ''' </summary>
    Public Event MsgSendStatus(NumSent As Integer, NumMessages As Integer)

    ''' <summary>
    ''' Specifies the way the e-mail message is delivered, such as whether
    ''' the e-mail message is written to a disk directory.  This property is set to
    ''' Network, by default.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DeliveryMethod() As System.Net.Mail.SmtpDeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network

    ''' <summary>
    ''' Used only when SendBatch creates its own SmtpClient. There is no range check here.
    ''' </summary>
    Private _Timeout As Integer = 180000 '3 minutes
    ''' <summary>
    ''' The timeout in milliseconds. By default, the value is 180,000 (3 minutes).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(value As Integer)
            _Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Property to indicate the maximum number of recipients that will receive an
    ''' e-mail message at one time.
    ''' </summary>
    ''' <value>maximum recipients per message</value>
    ''' <returns>Default is 90</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxRecipientsPerMsg As Integer
        Get
            ' Batch size used by SendBatch for both the To and the Bcc lists. For example, 200 To
            ' recipients go out as three messages of 90, 90 and 20.
            Return 90
        End Get
    End Property

    ''' <summary>
    ''' The file path location where e-mail messages should be written.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This property is required when writing e-mail messages to a file directory.</remarks>
    Public Property PickupDirectoryLocation() As String

    ''' <summary>
    ''' Replaces angle brackets with square brackets and ensures subject is not too long.
    ''' </summary>
    ''' <param name="Subject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ValidSubject(Subject As String) As String
        ' Trimming comes first, so the 255 limit counts characters after surrounding spaces are
        ' removed. For example, " <Re> news " becomes "[Re] news".
        Dim sbSubject As New StringBuilder(Trim(Subject))
        sbSubject.Replace("<"c, "["c)
        sbSubject.Replace(">"c, "]"c)
        ' The subject can then carry no "&#" sequence that would start a numeric character
        ' reference.
        sbSubject.Replace("&#", "__")

        ' A longer subject is cut to its first 255 characters with no marker. For example, 300
        ' characters in gives 255 out.
        If sbSubject.Length > 255 Then
            sbSubject.Length = 255
        End If
        Return sbSubject.ToString
    End Function

    ''' <summary>
    ''' Set this property to True (default) to force the sender to be provided
    ''' with a copy of the message.  This feature allows the user to know what
    ''' was provided to the recipients of the mailing.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Default value is True.</remarks>
    Public Property CopyToSender() As Boolean = True

    ''' <summary>
    ''' Specify to the mail server the priority of an e-mail message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgPriority() As MailPriority = MailPriority.Normal

    ''' <summary>
    ''' Set this property to true to have mail messages travel over a secure connection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EnableSsl() As Boolean

    ''' <summary>
    ''' The name of the SMTP Server.  If this parameter is not provided, the default
    ''' SMTP settings will be used.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Possible values are IP Address or fully qualified DNS name.</remarks>
    Public Property SMTPServer() As String
        Get
            Return m_SMTPServer
        End Get
        Set(Value As String)
            ' An empty server name makes SendBatch use a parameterless SmtpClient, which takes
            ' host and port from the application configuration. SMTPPort is then ignored.
            m_SMTPServer = Value
        End Set
    End Property

    ''' <summary>
    ''' The port number to be used to contact the SMTP Server.  By default, the
    ''' value is 25.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMTPPort() As Integer
        Get
            Return m_SMTPPort
        End Get
        Set(Value As Integer)
            m_SMTPPort = Value
        End Set
    End Property

    ''' <summary>
    ''' The e-mail address of the sender of the message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgFrom() As String
        Get
            Return m_MsgFrom
        End Get
        Set(Value As String)
            ' No prefix stripping happens here. SendEmail runs the value through FixEMailAddress
            ' before using it.
            m_MsgFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional parameter for specifying the name of the sender to be associated
    ''' with the e-mail address.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgFromName() As String
        Get
            Return m_MsgFromName
        End Get
        Set(Value As String)
            m_MsgFromName = Value
        End Set
    End Property

    ''' <summary>
    ''' The e-mail address of the recipient.  Multiple addresses can be separated by
    ''' semi-colon (;) or a comma.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgTo() As String
        Get
            Return m_MsgTo
        End Get
        Set(Value As String)
            m_MsgTo = Value
            ' Only one leading "smtp:" is removed, in any letter case, so "SMTP:box@host" is
            ' stored as "box@host". SendEmail assigns its MsgTo argument through this setter, so
            ' the same stripping applies there.
            If LCase(Left$(m_MsgTo, 5)) = "smtp:" Then
                m_MsgTo = Mid$(m_MsgTo, 6)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Allows for an associated name for the recipient of the message.  If multiple
    ''' recipients are specified, then multiple recipient names may be specified,
    ''' separated by a semi-colon.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgToName() As String
        Get
            Return m_MsgToName
        End Get
        Set(Value As String)
            ' Names pair with addresses by position. They are split on ";" only, because only the
            ' address list has ";" turned into ",".
            m_MsgToName = Value
        End Set
    End Property

    ''' <summary>
    ''' The e-mail address of additional recipient(s) who should receive the
    ''' message.  The recipient(s) are identified as Blind Carbon Copy recipient,
    ''' meaning that the primary recipient of the message is not aware that this
    ''' message was also sent to this recipient.  Multiple addresses can be separated by
    ''' semi-colon (;) or a comma.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgBCC() As String
        Get
            Return m_MsgBCC
        End Get
        Set(Value As String)
            m_MsgBCC = Value
            ' Same single "smtp:" stripping as MsgTo. SendEmail also assigns through this setter.
            If LCase(Left$(m_MsgBCC, 5)) = "smtp:" Then
                m_MsgBCC = Mid$(m_MsgBCC, 6)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Identifies a ReplyTo e-mail address.  This e-mail address will appear as
    ''' the From address in the recipient's e-mail message, making it easy for
    ''' the recipient to reply to.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgReplyTo() As String
        Get
            Return m_MsgReplyTo
        End Get
        Set(Value As String)
            m_MsgReplyTo = Value
            ' Same single "smtp:" stripping as MsgTo. The value is checked again with
            ' FixEMailAddress before it is added to the reply list.
            If LCase(Left$(m_MsgReplyTo, 5)) = "smtp:" Then
                m_MsgReplyTo = Mid$(m_MsgReplyTo, 6)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The subject of the e-mail message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgSubject() As String
        Get
            Return m_MsgSubject
        End Get
        Set(Value As String)
            m_MsgSubject = Value
        End Set
    End Property

    ''' <summary>
    ''' The content of the e-mail message, in ASCII text format.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgText() As String
        Get
            Return m_MsgText
        End Get
        Set(Value As String)
            m_MsgText = Value
        End Set
    End Property

    ''' <summary>
    ''' Content of HTML text to be sent with the e-mail message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HTMLText() As String
        Get
            Return m_HTMLText
        End Get
        Set(Value As String)
            ' When MsgText is also set, this goes out as an HTML alternate view. When MsgText is
            ' empty, this becomes the body itself.
            m_HTMLText = Value
        End Set
    End Property

    ''' <summary>
    ''' Set this property to True if the MsgText property contains HTML content.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>By default, this is set to False.</remarks>
    Public Property MsgIsBodyHtml() As Boolean
        Get
            Return m_IsBodyHtml
        End Get
        Set(value As Boolean)
            ' Only consulted when HTMLText is empty. Otherwise SendEmail sets IsBodyHtml from
            ' which bodies are present.
            m_IsBodyHtml = value
        End Set
    End Property

    ''' <summary>
    ''' Optional value to be provided for mail servers that require registration.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Register1() As String
        Private Get
            ' The getter is private, so callers can set the value but only this class reads it
            ' back. What it reads is the TranslateFrom result of the stored text, not the text as
            ' set. SendBatch uses it as a credential only when Register2 is also non-empty.
            Return MELRADEXCrypto.Symmetric.TranslateFrom(m_Register1, 1)
        End Get
        Set(Value As String)
            m_Register1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional value to be provided for mail servers that require registration.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Register2() As String
        Private Get
            ' Paired with Register1. Both must be non-empty for SendBatch to set credentials.
            Return MELRADEXCrypto.Symmetric.TranslateFrom(m_Register2, 2)
        End Get
        Set(Value As String)
            m_Register2 = Value
        End Set
    End Property


End Class
